' Stand-in of the CAD system's drawing database (Teigha.DatabaseServices): a drawing in memory with
' its tables, transactions that undo on Dispose without Commit, and the plain XML drawing file of
' DrawingFile.vb. It is not the CAD system; it holds only what the project calls.
Imports System.Reflection
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DwgVersion
        Current = 0
        AC1027 = 29
    End Enum

    ''' <summary>Refers to one object of a drawing; Null refers to none.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.IsErased
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return If(Target Is Nothing, Nothing, Target.Database)
            End Get
        End Property
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId) = Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Target Is Nothing, 0, Target.GetHashCode())
        End Function
    End Structure

    Public MustInherit Class DBObject
        Implements IDisposable

        Friend pDatabase As Database
        Friend pOwner As ObjectId
        Friend pErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDatabase Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwner
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property
        Public Sub [Erase]()
            [Erase](True)
        End Sub
        Public Sub [Erase](erasing As Boolean)
            If erasing AndAlso TypeOf Me Is LayerTableRecord AndAlso DirectCast(Me, LayerTableRecord).Name = "0" Then Throw New Runtime.Exception("eCannotBeErased: layer 0")
            pErased = erasing
        End Sub
        ''' <summary>Compile-time only: no extension dictionaries are kept.</summary>
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return ObjectId.Null
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
        End Sub
        ''' <summary>Opening for write: an entity on a locked layer refuses, as in the CAD system.</summary>
        Public Sub UpgradeOpen()
            If TypeOf Me Is Entity AndAlso DirectCast(Me, Entity).OnLockedLayer Then Throw New Runtime.Exception("eOnLockedLayer")
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>A copy of this object's state: every field, with lists copied.</summary>
        Friend Function CopyState() As DBObject
            Dim c As DBObject = DirectCast(MemberwiseClone(), DBObject)
            For Each f As FieldInfo In AllFields(Me.GetType())
                Dim v As Object = f.GetValue(c)
                If v IsNot Nothing AndAlso v.GetType.IsGenericType AndAlso v.GetType.GetGenericTypeDefinition Is GetType(List(Of)) Then
                    f.SetValue(c, Activator.CreateInstance(v.GetType, v))
                End If
            Next
            Return c
        End Function
        ''' <summary>Puts back the state that CopyState took.</summary>
        Friend Sub RestoreState(state As DBObject)
            For Each f As FieldInfo In AllFields(Me.GetType())
                f.SetValue(Me, f.GetValue(state))
            Next
        End Sub
        ''' <summary>A new object, not in any drawing, with this object's state.</summary>
        Friend Function CloneDetached() As DBObject
            Dim c As DBObject = CopyState()
            c.pDatabase = Nothing : c.pOwner = ObjectId.Null : c.pErased = False
            Return c
        End Function
        Private Shared Function AllFields(t As Type) As List(Of FieldInfo)
            Dim r As New List(Of FieldInfo)
            While t IsNot Nothing
                r.AddRange(t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return r
        End Function
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database
        Friend Sub New(db As Database)
            Me.db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>
    ''' Remembers the whole drawing when it starts; Dispose without Commit puts it back, so every
    ''' change, addition and erasure made meanwhile is undone.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly db As Database
        Private snapshot As List(Of KeyValuePair(Of DBObject, DBObject))

        Friend Sub New(db As Database)
            Me.db = db
            snapshot = db.AllObjects.Select(Function(o) New KeyValuePair(Of DBObject, DBObject)(o, o.CopyState())).ToList()
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception("eNullObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New Runtime.Exception("eWasErased")
            If mode = OpenMode.ForWrite AndAlso Not forceOpenOnLockedLayer Then id.Target.UpgradeOpen()
            Return id.Target
        End Function
        ''' <summary>The object is already in the drawing once appended; nothing more is needed.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
            snapshot = Nothing
        End Sub
        Public Sub Abort()
            If snapshot Is Nothing Then Return
            db.AllObjects = snapshot.Select(Function(p) p.Key).ToList()
            For Each p As KeyValuePair(Of DBObject, DBObject) In snapshot
                p.Key.RestoreState(p.Value)
            Next
            snapshot = Nothing
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    Public Class Database
        Implements IDisposable

        Friend AllObjects As New List(Of DBObject)
        Private ReadOnly pTransactionManager As TransactionManager
        Friend pBlockTable As BlockTable
        Friend pLayerTable As LayerTable
        Friend pLinetypeTable As LinetypeTable
        ''' <summary>The user coordinate system of the drawing, read from and saved to the file.</summary>
        Friend Ucs As Matrix3d = Matrix3d.Identity
        Private pFilename As String = ""

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            pTransactionManager = New TransactionManager(Me)
            pBlockTable = AddObject(New BlockTable(), ObjectId.Null)
            pLayerTable = AddObject(New LayerTable(), ObjectId.Null)
            pLinetypeTable = AddObject(New LinetypeTable(), ObjectId.Null)
            If buildDefaultDrawing Then AddDefaults()
        End Sub
        ''' <summary>The records every drawing has: model and paper space, layer 0 and the basic linetypes.</summary>
        Friend Sub AddDefaults()
            For Each n As String In {"ByBlock", "ByLayer", "Continuous"}
                If Not pLinetypeTable.Has(n) Then pLinetypeTable.Add(New LinetypeTableRecord() With {.Name = n})
            Next
            For Each n As String In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                If Not pBlockTable.Has(n) Then pBlockTable.Add(New BlockTableRecord() With {.Name = n})
            Next
            If Not pLayerTable.Has("0") Then pLayerTable.Add(New LayerTableRecord() With {.Name = "0"})
        End Sub
        Friend Function AddObject(Of T As DBObject)(o As T, owner As ObjectId) As T
            o.pDatabase = Me
            o.pOwner = owner
            AllObjects.Add(o)
            Return o
        End Function

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTransactionManager
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return pLinetypeTable.ObjectId
            End Get
        End Property
        ''' <summary>Compile-time only: no layouts are kept.</summary>
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return ObjectId.Null
            End Get
        End Property
        Public ReadOnly Property Filename As String
            Get
                Return pFilename
            End Get
        End Property

        ''' <summary>Reads a drawing in the plain XML format of DrawingFile.vb.</summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            DrawingFile.Read(Me, fileName)
            pFilename = IO.Path.GetFullPath(fileName)
        End Sub
        ''' <summary>
        ''' The version argument is ignored and the XML format is always written, unlike the CAD
        ''' system, which saves a DWG file of the version asked for.
        ''' </summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            DrawingFile.Write(Me, fileName)
            pFilename = IO.Path.GetFullPath(fileName)
        End Sub
        ''' <summary>
        ''' Does nothing in this stub; in the CAD system it reads in every object not yet loaded
        ''' from the file and, when closeFile is True, closes that file.
        ''' </summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>Adds the linetype of that name (case ignored) from a .lin file; throws when the file lacks it.</summary>
        Public Sub LoadLineTypeFile(ltypeName As String, fileName As String)
            Dim lines As String() = IO.File.ReadAllLines(fileName)
            For i As Integer = 0 To lines.Length - 1
                Dim ln As String = lines(i).Trim()
                If ln.StartsWith("*") AndAlso ln.Substring(1).Split(","c)(0).Trim().Equals(ltypeName, StringComparison.OrdinalIgnoreCase) Then
                    Dim comma As Integer = ln.IndexOf(","c)
                    pLinetypeTable.Add(New LinetypeTableRecord() With {
                        .Name = ln.Substring(1).Split(","c)(0).Trim(),
                        .AsciiDescription = If(comma < 0, "", ln.Substring(comma + 1)),
                        .Pattern = If(i + 1 < lines.Length, lines(i + 1).Trim(), "")})
                    Return
                End If
            Next
            Throw New Runtime.Exception("eUndefinedLineType: " & ltypeName)
        End Sub

        ''' <summary>Adds a block definition that refers to the external drawing; its content is not loaded.</summary>
        Public Function AttachXref(fileName As String, blockName As String) As ObjectId
            Return pBlockTable.Add(New BlockTableRecord() With {.Name = blockName, .PathName = fileName})
        End Function

        ''' <summary>
        ''' Makes a block definition of the source drawing's model space and returns its id; the layers
        ''' and blocks that its entities use and this drawing lacks are copied along.
        ''' </summary>
        Public Function Insert(blockName As String, sourceDb As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim btr As New BlockTableRecord() With {.Name = blockName}
            pBlockTable.Add(btr)
            CopyEntities(sourceDb, sourceDb.pBlockTable(BlockTableRecord.ModelSpace), btr)
            Return btr.ObjectId
        End Function
        Private Sub CopyEntities(src As Database, from As ObjectId, into As BlockTableRecord)
            For Each id As ObjectId In DirectCast(from.Target, BlockTableRecord)
                Dim ent As Entity = DirectCast(id.Target, Entity)
                If Not pLayerTable.Has(ent.Layer) Then
                    Dim lay As LayerTableRecord = DirectCast(src.pLayerTable(ent.Layer).Target.CloneDetached(), LayerTableRecord)
                    Dim ltName As String = lay.LinetypeName
                    ' A linetype this drawing lacks becomes Continuous in this stub, whereas the
                    ' CAD system copies the source layer's linetype along with the layer.
                    lay.LinetypeObjectId = pLinetypeTable(If(pLinetypeTable.Has(ltName), ltName, "Continuous"))
                    pLayerTable.Add(lay)
                End If
                Dim part As Entity = DirectCast(ent.CloneDetached(), Entity)
                into.AppendEntity(part)
                If TypeOf part Is BlockReference Then
                    Dim br As BlockReference = DirectCast(part, BlockReference), name As String = br.Name
                    If Not pBlockTable.Has(name) Then
                        Dim nested As New BlockTableRecord() With {.Name = name, .Origin = DirectCast(br.pBlock.Target, BlockTableRecord).Origin}
                        pBlockTable.Add(nested)
                        CopyEntities(src, src.pBlockTable(name), nested)
                    End If
                    br.pBlock = pBlockTable(name)
                    br.AttIds.Clear()
                    For Each attId As ObjectId In DirectCast(ent, BlockReference).AttributeCollection
                        br.AttributeCollection.AppendAttribute(DirectCast(attId.Target.CloneDetached(), AttributeReference))
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Does nothing in this stub; in the CAD system, disposing a database frees it, and its
        ''' objects must not be used afterwards.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A code and value of a selection filter: 0 entity type, 2 block name, 8 layer.</summary>
    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Structure Extents3d
        Private pMin As Point3d
        Private pMax As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            pMin = min : pMax = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return pMin
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return pMax
            End Get
        End Property
        Public Sub AddPoint(p As Point3d)
            pMin = New Point3d(Math.Min(pMin.X, p.X), Math.Min(pMin.Y, p.Y), Math.Min(pMin.Z, p.Z))
            pMax = New Point3d(Math.Max(pMax.X, p.X), Math.Max(pMax.Y, p.Y), Math.Max(pMax.Z, p.Z))
        End Sub
        Public Sub AddExtents(e As Extents3d)
            AddPoint(e.MinPoint) : AddPoint(e.MaxPoint)
        End Sub
    End Structure

    ''' <summary>Compile-time only: layouts and clipping filters are not kept.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Public Function Contains(key As String) As Boolean
            Return False
        End Function
        Public Function GetAt(key As String) As ObjectId
            Return ObjectId.Null
        End Function
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            Return ObjectId.Null
        End Function
        Public Sub Remove(key As String)
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return New List(Of DBDictionaryEntry)().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
    End Structure

    ''' <summary>Compile-time only: layouts are not kept.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager()
        Public Property CurrentLayout As String = "Model"
    End Class

    Namespace Filters
        ''' <summary>Compile-time only: xref clipping is not done.</summary>
        Public Class SpatialFilterDefinition
            Public Sub New(points As Point2dCollection, normal As Vector3d, elevation As Double, frontClip As Double, backClip As Double, enabled As Boolean)
            End Sub
        End Class
        ''' <summary>Compile-time only: xref clipping is not done.</summary>
        Public Class SpatialFilter
            Inherits DBObject
            Public Property Definition As SpatialFilterDefinition
        End Class
    End Namespace

End Namespace

Namespace Teigha.Runtime
    ''' <summary>The error the stand-in throws where the CAD system reports an error status.</summary>
    Public Class Exception
        Inherits System.Exception
        ''' <summary>
        ''' This stub keeps only a message. The CAD system's exception also carries an ErrorStatus
        ''' value, so here the status is found only in the message text.
        ''' </summary>
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
