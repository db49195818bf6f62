' Stand-in of the CAD system's application, documents and editor (Bricscad.ApplicationServices,
' Bricscad.EditorInput) and of its COM side (BricscadApp). It is not the CAD system: commands sent
' to it are written to the command line (standard output) and kept in the document's command log,
' not interpreted.
Imports System.Text.RegularExpressions
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Private Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"FILEDIA", CShort(1)}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
        ''' <summary>The COM application; its ActiveDocument is the active document's COM document.</summary>
        Public Shared ReadOnly Property AcadApplication As Object = New BricscadApp.AcadApplication()

        Public Shared Function GetSystemVariable(name As String) As Object
            Return SystemVariables(name)
        End Function
        ''' <summary>The value keeps the variable's type (FILEDIA is a Short).</summary>
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            SystemVariables(name) = Convert.ChangeType(value, SystemVariables(name).GetType)
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
        ''' <summary>Reads the drawing file and makes it the active document.</summary>
        Public Function Open(fileName As String, Optional forReadOnly As Boolean = False, Optional password As String = "") As Document
            MdiActiveDocument = New Document(fileName)
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Private ReadOnly pDatabase As New Database(False, True)
        Private ReadOnly pEditor As EditorInput.Editor
        ''' <summary>Every command sent to this document, in order (the stand-in keeps them instead of running them).</summary>
        Public ReadOnly Property CommandLog As New List(Of String)
        Public ReadOnly Property AcadDocument As Object

        Friend Sub New(fileName As String)
            pDatabase.ReadDwgFile(fileName, IO.FileShare.ReadWrite, False, "")
            pEditor = New EditorInput.Editor(Me)
            AcadDocument = New BricscadApp.AcadDocument(Me)
        End Sub
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property Editor As EditorInput.Editor
            Get
                Return pEditor
            End Get
        End Property
        ''' <summary>The full path of the drawing file.</summary>
        Public ReadOnly Property Name As String
            Get
                Return pDatabase.Filename
            End Get
        End Property
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(value As SelectionSet)
            Me.Value = value
            Status = If(value Is Nothing, PromptStatus.Error, PromptStatus.OK)
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly pDocument As ApplicationServices.Document
        Friend Sub New(document As ApplicationServices.Document)
            pDocument = document
        End Sub
        Public ReadOnly Property Document As ApplicationServices.Document
            Get
                Return pDocument
            End Get
        End Property
        ''' <summary>Writes to standard output, the stand-in's command line.</summary>
        Public Sub WriteMessage(message As String)
            Console.WriteLine(message)
        End Sub
        ''' <summary>The drawing's UCS as a matrix from UCS to world coordinates.</summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d
            Get
                Return pDocument.Database.Ucs
            End Get
            Set(value As Matrix3d)
                pDocument.Database.Ucs = value
            End Set
        End Property

        ''' <summary>
        ''' The model-space entities that match every code of the filter: 0 the DXF type, 2 the block
        ''' name (block references only), 8 the layer. Values are CAD wildcards, case ignored.
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim db As Database = pDocument.Database
            Dim ms As BlockTableRecord = DirectCast(db.pBlockTable(BlockTableRecord.ModelSpace).Target, BlockTableRecord)
            Dim found As ObjectId() = ms.Where(Function(id) filter.Values.All(Function(tv) Matches(DirectCast(id.Target, Entity), tv))).ToArray()
            Return New PromptSelectionResult(If(found.Length = 0, Nothing, New SelectionSet(found)))
        End Function
        Private Shared Function Matches(ent As Entity, tv As TypedValue) As Boolean
            Select Case tv.TypeCode
                Case 0 : Return WildcardMatch(ent.DxfName, CStr(tv.Value))
                Case 2 : Return TypeOf ent Is BlockReference AndAlso WildcardMatch(DirectCast(ent, BlockReference).Name, CStr(tv.Value))
                Case 8 : Return WildcardMatch(ent.Layer, CStr(tv.Value))
                Case Else : Return True
            End Select
        End Function
        ''' <summary>CAD wildcards: * any text, ? one character, # one digit, @ one letter; a comma separates alternatives.</summary>
        Friend Shared Function WildcardMatch(value As String, pattern As String) As Boolean
            Return pattern.Split(","c).Any(Function(p) Regex.IsMatch(value, "^" & String.Concat(p.Select(
                Function(c) If(c = "*"c, ".*", If(c = "?"c, ".", If(c = "#"c, "[0-9]", If(c = "@"c, "\p{L}", Regex.Escape(c.ToString))))))) & "$", RegexOptions.IgnoreCase))
        End Function
    End Class

End Namespace

Namespace BricscadApp

    Public Interface IAcadDocument
        Sub SendCommand(command As String)
        Sub PurgeAll()
    End Interface

    Public Class AcadApplication
        Public ReadOnly Property ActiveDocument As AcadDocument
            Get
                Return DirectCast(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.AcadDocument, AcadDocument)
            End Get
        End Property
    End Class

    Public Class AcadDocument
        Implements IAcadDocument
        Private ReadOnly doc As Bricscad.ApplicationServices.Document
        Friend Sub New(doc As Bricscad.ApplicationServices.Document)
            Me.doc = doc
        End Sub
        ''' <summary>Written to the command line and kept in the document's command log; not interpreted.</summary>
        Public Sub SendCommand(command As String) Implements IAcadDocument.SendCommand
            doc.Editor.WriteMessage(command)
            doc.CommandLog.Add(command)
        End Sub
        ''' <summary>Erases the block definitions that no block reference uses, until none is left.</summary>
        Public Sub PurgeAll() Implements IAcadDocument.PurgeAll
            Dim db As Database = doc.Database
            Dim purged As Boolean = True
            While purged
                Dim used As List(Of DBObject) = db.AllObjects.OfType(Of BlockReference)().
                    Where(Function(r) Not r.IsErased AndAlso Not r.OwnerId.IsErased).Select(Function(r) r.BlockTableRecord.Target).ToList()
                Dim unused As List(Of BlockTableRecord) = db.pBlockTable.Select(Function(id) DirectCast(id.Target, BlockTableRecord)).
                    Where(Function(b) Not b.Name.StartsWith("*Model_Space") AndAlso Not b.Name.StartsWith("*Paper_Space") AndAlso Not used.Contains(b)).ToList()
                unused.ForEach(Sub(b) b.Erase())
                purged = unused.Count > 0
            End While
        End Sub
    End Class

End Namespace
