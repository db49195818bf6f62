' Stand-in of the CAD system's entities (Teigha.DatabaseServices): lines, polylines, texts, block
' references and attributes, with their geometry computed for real. It is not the CAD system; it
' holds only what the project calls.
Imports Teigha.Geometry
Imports Teigha.Colors

Namespace Teigha.DatabaseServices

    ''' <summary>
    ''' Models the entities with their geometry worked out in plain code. TransformBy moves each
    ''' entity's points and adds to its rotation the angle the matrix turns the X axis by.
    ''' GeometricExtents is the box around each entity's defining points. A block reference holds
    ''' its attribute references by id, moves them with itself in TransformBy, and lists them
    ''' through a collection that is built anew on each access and leaves erased ones out.
    ''' </summary>
    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public MustInherit Class Entity
        Inherits DBObject
        Friend pLayer As String = "0"

        ''' <summary>The DXF name that selection filters match (code 0).</summary>
        Friend MustOverride ReadOnly Property DxfName As String
        ''' <summary>The points whose box is the entity's extents.</summary>
        Friend MustOverride Function DefiningPoints() As IEnumerable(Of Point3d)
        Public MustOverride Sub TransformBy(m As Matrix3d)

        Public Property Layer As String
            Get
                Return pLayer
            End Get
            Set(value As String)
                pLayer = value
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                If pDatabase Is Nothing OrElse Not pDatabase.pLayerTable.Has(pLayer) Then Return ObjectId.Null
                Return pDatabase.pLayerTable(pLayer)
            End Get
            Set(value As ObjectId)
                pLayer = DirectCast(value.Target, LayerTableRecord).Name
            End Set
        End Property
        Friend ReadOnly Property OnLockedLayer As Boolean
            Get
                Return Not LayerId.IsNull AndAlso DirectCast(LayerId.Target, LayerTableRecord).IsLocked
            End Get
        End Property
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property Linetype As String = "ByLayer"
        ''' <summary>
        ''' Unlike the CAD system, which boxes the drawn shape, this box spans only the defining
        ''' points: a text or block reference gives just its insertion point, and arcs from polyline
        ''' bulges are not counted.
        ''' </summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As List(Of Point3d) = DefiningPoints().ToList()
                Dim e As New Extents3d(pts(0), pts(0))
                For Each p As Point3d In pts
                    e.AddPoint(p)
                Next
                Return e
            End Get
        End Property
        ''' <summary>The angle by which m turns the X axis in the XY plane.</summary>
        Friend Shared Function TurnAngle(m As Matrix3d) As Double
            Dim v As Vector3d = Vector3d.XAxis.TransformBy(m)
            Return Math.Atan2(v.Y, v.X)
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits Entity
    End Class

    Public Class Line
        Inherits Curve
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d
        Public Sub New()
        End Sub
        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            Me.StartPoint = startPoint : Me.EndPoint = endPoint
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property
        Friend Overrides Function DefiningPoints() As IEnumerable(Of Point3d)
            Return {StartPoint, EndPoint}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            StartPoint = StartPoint.TransformBy(m) : EndPoint = EndPoint.TransformBy(m)
        End Sub
    End Class

    ''' <summary>A lightweight polyline: 2D vertices with bulges and widths at one elevation.</summary>
    Public Class Polyline
        Inherits Curve
        Friend Structure Vertex
            Public Point As Point2d
            Public Bulge, StartWidth, EndWidth As Double
        End Structure
        Friend Verts As New List(Of Vertex)
        Public Property Closed As Boolean
        Public Property Elevation As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Verts.Count
            End Get
        End Property
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Verts.Insert(index, New Vertex With {.Point = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Verts(index).Point
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Verts(index).Point.X, Verts(index).Point.Y, Elevation)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return Verts(index).Bulge
        End Function
        ''' <summary>The width of the first vertex; setting it gives every vertex that width.</summary>
        Public Property ConstantWidth As Double
            Get
                Return If(Verts.Count = 0, 0, Verts(0).StartWidth)
            End Get
            Set(value As Double)
                For i As Integer = 0 To Verts.Count - 1
                    Verts(i) = New Vertex With {.Point = Verts(i).Point, .Bulge = Verts(i).Bulge, .StartWidth = value, .EndWidth = value}
                Next
            End Set
        End Property
        Friend Overrides Function DefiningPoints() As IEnumerable(Of Point3d)
            Return Enumerable.Range(0, Verts.Count).Select(Function(i) GetPoint3dAt(i))
        End Function
        ''' <summary>
        ''' Bulges and widths are copied unchanged, so scaling does not widen the segments and a
        ''' mirror leaves arcs bowing the original way; the CAD system adjusts both.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            For i As Integer = 0 To Verts.Count - 1
                Dim p As Point3d = GetPoint3dAt(i).TransformBy(m)
                Verts(i) = New Vertex With {.Point = New Point2d(p.X, p.Y), .Bulge = Verts(i).Bulge, .StartWidth = Verts(i).StartWidth, .EndWidth = Verts(i).EndWidth}
            Next
            Elevation = New Point3d(0, 0, Elevation).TransformBy(m).Z
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Friend pAlignment As Point3d
        Public Property Position As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double = 2.5
        Public Property Rotation As Double
        Public Property WidthFactor As Double = 1
        Public Property HorizontalMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Property TextStyleId As ObjectId

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property
        ''' <summary>The point the text is aligned at; for left-aligned text, its position.</summary>
        Public Property AlignmentPoint As Point3d
            Get
                Return If(HorizontalMode = TextHorizontalMode.TextLeft, Position, pAlignment)
            End Get
            Set(value As Point3d)
                pAlignment = value
            End Set
        End Property
        Friend Overrides Function DefiningPoints() As IEnumerable(Of Point3d)
            Return {Position}
        End Function
        ''' <summary>
        ''' The height is scaled by the length the matrix gives the X axis, and the normal is kept,
        ''' so a matrix that tilts the text out of its plane does not reorient it as the CAD system
        ''' would.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m) : pAlignment = pAlignment.TransformBy(m)
            Rotation += TurnAngle(m)
            Height *= Vector3d.XAxis.TransformBy(m).Length
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            Me.Position = position : TextString = text : Me.Tag = tag : TextStyleId = style
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
        ''' <summary>Takes tag, text, layer and placement of the definition, placed by the reference's transform.</summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag : TextString = definition.TextString : Layer = definition.Layer
            Position = definition.Position : pAlignment = definition.pAlignment : Height = definition.Height
            Rotation = definition.Rotation : HorizontalMode = definition.HorizontalMode : WidthFactor = definition.WidthFactor
            TransformBy(blockTransform)
        End Sub
    End Class

    ''' <summary>The attribute references of one block reference, erased ones left out.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly owner As BlockReference
        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub
        Private ReadOnly Property Live As List(Of ObjectId)
            Get
                Return owner.AttIds.Where(Function(id) Not id.IsErased).ToList()
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Live(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Live.Count
            End Get
        End Property
        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            owner.pDatabase.AddObject(att, owner.ObjectId)
            owner.AttIds.Add(att.ObjectId)
            Return att.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend pBlock As ObjectId
        Friend pPosition As Point3d
        Friend AttIds As New List(Of ObjectId)
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Normal As Vector3d = Vector3d.ZAxis

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            pPosition = position : pBlock = blockTableRecord
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
        ''' <summary>Setting it leaves the attribute references where they are, as in the CAD system; TransformBy moves them.</summary>
        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(value As Point3d)
                pPosition = value
            End Set
        End Property
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return pBlock
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return DirectCast(pBlock.Target, BlockTableRecord).Name
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        ''' <summary>From block coordinates to the drawing: origin, scale, rotation, then position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim origin As Point3d = DirectCast(pBlock.Target, BlockTableRecord).Origin
                Return Matrix3d.Displacement(pPosition.GetAsVector) * Matrix3d.Rotation(Rotation, Normal, Point3d.Origin) *
                    Matrix3d.Scaling(ScaleFactors, Point3d.Origin) * Matrix3d.Displacement(-origin.GetAsVector)
            End Get
        End Property
        ''' <summary>Copies of the block's entities placed by the reference's transform; nothing is added to the drawing.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            For Each id As ObjectId In DirectCast(pBlock.Target, BlockTableRecord)
                Dim part As Entity = DirectCast(id.Target.CloneDetached(), Entity)
                If TypeOf part Is BlockReference Then DirectCast(part, BlockReference).AttIds.Clear()
                part.TransformBy(BlockTransform)
                entitySet.Add(part)
            Next
        End Sub
        ''' <summary>Appends the exploded parts to the reference's own space; the reference stays.</summary>
        Public Sub ExplodeToOwnerSpace()
            Dim parts As New DBObjectCollection
            Explode(parts)
            For Each part As Entity In parts
                DirectCast(pOwner.Target, BlockTableRecord).AppendEntity(part)
            Next
        End Sub
        Friend Overrides Function DefiningPoints() As IEnumerable(Of Point3d)
            Return {pPosition}
        End Function
        ''' <summary>
        ''' Unlike the CAD system, the normal is left unchanged and all three scale factors are
        ''' multiplied by the length the matrix gives the X axis, so a mirror or a non-uniform
        ''' scaling is not reproduced.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim sx As Double = Vector3d.XAxis.TransformBy(m).Length
            pPosition = pPosition.TransformBy(m)
            Rotation += TurnAngle(m)
            ScaleFactors = New Scale3d(ScaleFactors.X * sx, ScaleFactors.Y * sx, ScaleFactors.Z * sx)
            For Each id As ObjectId In AttIds
                DirectCast(id.Target, Entity).TransformBy(m)
            Next
        End Sub
    End Class

End Namespace
