' Stand-in of the CAD system's symbol tables (Teigha.DatabaseServices): blocks, layers and
' linetypes of a drawing in memory. It is not the CAD system; it holds only what the project calls.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A table of named records; walking it and looking names up skip erased records.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend Records As New List(Of ObjectId)

        Private Function Find(name As String) As ObjectId
            Return Me.FirstOrDefault(Function(id) DirectCast(id.Target, SymbolTableRecord).Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Not Find(name).IsNull
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New Runtime.Exception("eKeyNotFound: " & name)
                Return id
            End Get
        End Property
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New Runtime.Exception("eDuplicateRecordName: " & record.Name)
            pDatabase.AddObject(record, ObjectId)
            Records.Add(record.ObjectId)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    ''' <summary>A block definition, model space or paper space: entities in drawing order.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend Entities As New List(Of ObjectId)
        Public Property Origin As Point3d
        ''' <summary>The external drawing of an xref; empty for a block of this drawing.</summary>
        Public Property PathName As String = ""

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property
        ''' <summary>Model space or a paper space.</summary>
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        ''' <summary>A block whose name starts with "*", such as *U12; the spaces are not.</summary>
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property
        Public Function AppendEntity(ent As Entity) As ObjectId
            pDatabase.AddObject(ent, ObjectId)
            Entities.Add(ent.ObjectId)
            Return ent.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Where(Function(id) Not id.IsErased).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Public Property LinetypeObjectId As ObjectId
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean
        Public Property IsLocked As Boolean
        Public Property LineWeight As Integer = -3
        ''' <summary>The linetype's name, or Continuous when none is set.</summary>
        Friend ReadOnly Property LinetypeName As String
            Get
                Return If(LinetypeObjectId.IsNull, "Continuous", DirectCast(LinetypeObjectId.Target, LinetypeTableRecord).Name)
            End Get
        End Property
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Public Property AsciiDescription As String = ""
        ''' <summary>The pattern line of the .lin file ("A,..."), kept as text.</summary>
        Public Property Pattern As String = ""
    End Class

End Namespace

Namespace Teigha.Colors
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    ''' <summary>A colour index (0 ByBlock, 256 ByLayer, else 1-255) and its method.</summary>
    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method : ColorIndex = index
        End Sub
        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            If index = 256 Then method = ColorMethod.ByLayer
            If index = 0 Then method = ColorMethod.ByBlock
            If method = ColorMethod.ByLayer Then index = 256
            If method = ColorMethod.ByBlock Then index = 0
            Return New Color(method, index)
        End Function
    End Class
End Namespace
