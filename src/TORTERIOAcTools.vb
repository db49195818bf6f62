Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' Helpers on the drawing database shared by the functions: spaces, layers, selections, block
    ''' references and their attributes, curve points.
    ''' </summary>
    Public Module TORTERIOAcTools

        Public Function getModelSpace(ByVal ta As Transaction, ByVal db As Database, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As BlockTableRecord
            Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForRead)
            Return ta.GetObject(bt(BlockTableRecord.ModelSpace), Mode)
        End Function

        ''' <summary>
        ''' Returns the ObjectId of the layer; a missing layer is made with the colour index and line
        ''' weight given. An existing layer is left as it is.
        ''' </summary>
        ''' <param name="Transparency">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Linetype">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Plottable">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="UpdateExisting">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Reserved">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function createLayer(ByVal ta As Transaction, ByVal db As Database, ByVal LayerName As String,
                                    Optional ByVal ColorIndex As Short = 7, Optional ByVal LineWeight As Integer = -3,
                                    Optional ByVal Transparency As Double = 0, Optional ByVal Linetype As String = "",
                                    Optional ByVal Plottable As Boolean = True, Optional ByVal UpdateExisting As Boolean = True,
                                    Optional ByVal Reserved As Integer = 0) As ObjectId
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
            If lt.Has(LayerName) Then Return lt(LayerName)
            Dim lay As New LayerTableRecord
            lay.Name = LayerName
            lay.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, ColorIndex)
            lay.LineWeight = LineWeight
            lay.LinetypeObjectId = getLinetypeDef(ta, db, "Continuous").ObjectId
            Dim id As ObjectId = lt.Add(lay)
            ta.AddNewlyCreatedDBObject(lay, True)
            Return id
        End Function

        ''' <summary>
        ''' Returns the ObjectId of the layer; a missing layer is made with the colour, linetype and
        ''' line weight of the source layer.
        ''' </summary>
        ''' <param name="SetCurrent">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function createLayerCopy(ByVal ta As Transaction, ByVal db As Database, ByVal LayerName As String, ByVal SourceLayerId As ObjectId, Optional ByVal SetCurrent As Boolean = False) As ObjectId
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForWrite)
            If lt.Has(LayerName) Then Return lt(LayerName)
            Dim src As LayerTableRecord = ta.GetObject(SourceLayerId, OpenMode.ForRead)
            Dim lay As New LayerTableRecord
            lay.Name = LayerName
            lay.Color = src.Color
            lay.LinetypeObjectId = src.LinetypeObjectId
            lay.LineWeight = src.LineWeight
            Dim id As ObjectId = lt.Add(lay)
            ta.AddNewlyCreatedDBObject(lay, True)
            Return id
        End Function

        ''' <summary>The layer of that name, or Nothing when the drawing lacks it.</summary>
        Public Function getLayerDef(ByVal ta As Transaction, ByVal db As Database, ByVal LayerName As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As LayerTableRecord
            Dim lt As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForRead)
            If Not lt.Has(LayerName) Then Return Nothing
            Return ta.GetObject(lt(LayerName), Mode)
        End Function

        ''' <summary>The linetype of that name, or Nothing when the drawing lacks it.</summary>
        Public Function getLinetypeDef(ByVal ta As Transaction, ByVal db As Database, ByVal LinetypeName As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As LinetypeTableRecord
            Dim lt As LinetypeTable = ta.GetObject(db.LinetypeTableId, OpenMode.ForRead)
            If Not lt.Has(LinetypeName) Then Return Nothing
            Return ta.GetObject(lt(LinetypeName), Mode)
        End Function

        ''' <summary>All entities on the layers (CAD wildcards, comma lists), or Nothing when none matches.</summary>
        ''' <param name="Flag1">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Flag2">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Prompt">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function getSelectionSet(ByVal ed As Editor, ByVal Layers As String, Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False, Optional ByVal Prompt As String = "") As SelectionSet
            Return SelectAll(ed, New TypedValue(8, Layers))
        End Function

        ''' <summary>The block references of those names on those layers, or Nothing when none matches.</summary>
        ''' <param name="Flag1">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Flag2">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Prompt">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function getSelectionSet_ByBlockNames(ByVal ed As Editor, ByVal BlockNames As String, Optional ByVal Layers As String = "*", Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False, Optional ByVal Prompt As String = "") As SelectionSet
            Return SelectAll(ed, New TypedValue(0, "INSERT"), New TypedValue(2, BlockNames), New TypedValue(8, Layers))
        End Function

        ''' <summary>The entities of that DXF type (TEXT, LWPOLYLINE, ...) on those layers, or Nothing when none matches.</summary>
        ''' <param name="Flag1">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Flag2">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Prompt">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function getSelectionSet_ByObjectType(ByVal ed As Editor, ByVal ObjectType As String, Optional ByVal Layers As String = "*", Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False, Optional ByVal Prompt As String = "") As SelectionSet
            Return SelectAll(ed, New TypedValue(0, ObjectType), New TypedValue(8, Layers))
        End Function

        Private Function SelectAll(ByVal ed As Editor, ByVal ParamArray Filter As TypedValue()) As SelectionSet
            Dim res As PromptSelectionResult = ed.SelectAll(New SelectionFilter(Filter))
            If res.Status = PromptStatus.OK Then Return res.Value
            Return Nothing
        End Function

        ''' <summary>The selected objects opened in the transaction; an empty collection for Nothing.</summary>
        Public Function SelectionSet_to_DBObjectCollection(ByVal ss As SelectionSet, ByVal ta As Transaction, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As DBObjectCollection
            Dim coll As New DBObjectCollection
            If ss IsNot Nothing Then
                For Each id As ObjectId In ss.GetObjectIds
                    coll.Add(ta.GetObject(id, Mode))
                Next
            End If
            Return coll
        End Function

        ''' <summary>Explodes the reference into its own space and returns the parts; the reference stays.</summary>
        Public Function BlockRefExplode(ByVal ta As Transaction, ByVal db As Database, ByVal br As BlockReference) As DBObjectCollection
            Dim parts As New DBObjectCollection
            br.Explode(parts)
            Dim space As BlockTableRecord = ta.GetObject(br.OwnerId, OpenMode.ForWrite)
            For Each ent As Entity In parts
                space.AppendEntity(ent)
                ta.AddNewlyCreatedDBObject(ent, True)
            Next
            Return parts
        End Function

        ''' <summary>The attribute reference with that tag (case ignored), or Nothing.</summary>
        Public Function BlockRefGetAttRef(ByVal ta As Transaction, ByVal Atts As AttributeCollection, ByVal Tag As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead) As AttributeReference
            For Each id As ObjectId In Atts
                Dim att As AttributeReference = ta.GetObject(id, Mode)
                If att.Tag.ToUpper = Tag.ToUpper Then Return att
            Next
            Return Nothing
        End Function

        ''' <summary>The text of the attribute with that tag (case ignored), or "" when it is missing.</summary>
        Public Function BlockRefGetAttValue(ByVal ta As Transaction, ByVal Atts As AttributeCollection, ByVal Tag As String) As String
            Dim att As AttributeReference = BlockRefGetAttRef(ta, Atts, Tag)
            If att Is Nothing Then Return ""
            Return att.TextString
        End Function

        ''' <summary>Sets the text of the attribute with that tag (case ignored); False when it is missing.</summary>
        ''' <param name="Flag1">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Flag2">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function BlockRefSetAttValue(ByVal ta As Transaction, ByVal Atts As AttributeCollection, ByVal Tag As String, ByVal Value As String, Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False) As Boolean
            Dim att As AttributeReference = BlockRefGetAttRef(ta, Atts, Tag, OpenMode.ForWrite)
            If att Is Nothing Then Return False
            att.TextString = Value
            Return True
        End Function

        ''' <summary>
        ''' Inserts a reference to the block into the space, with attribute references made from the
        ''' block's attribute definitions. A name that is a .dwg path loads that drawing as the block
        ''' of its file name, unless the drawing already has that block. Returns ObjectId.Null, and
        ''' reports it as MsgType, when the block cannot be had.
        ''' </summary>
        ''' <param name="Flag">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function BlockRefInsert(ByVal ta As Transaction, ByVal Space As BlockTableRecord, ByVal BlockName As String, ByVal Position As Point3d, ByVal LayerId As ObjectId,
                                       ByVal Scale As Scale3d, ByVal Rotation As Double, Optional ByVal Flag As Boolean = True, Optional ByVal MsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.All) As ObjectId
            Dim db As Database = Space.Database
            Dim bt As BlockTable = ta.GetObject(db.BlockTableId, OpenMode.ForWrite)
            Dim DefName As String = BlockName
            If BlockName.ToLower.EndsWith(".dwg") Then DefName = IO.Path.GetFileNameWithoutExtension(BlockName)
            If Not bt.Has(DefName) Then
                If DefName = BlockName OrElse Not IO.File.Exists(BlockName) Then
                    TORTERIOMessaging.MessageAdd2("Block nicht gefunden: " & BlockName, Nothing, MsgType)
                    Return ObjectId.Null
                End If
                Using src As New Database(False, True)
                    src.ReadDwgFile(BlockName, IO.FileShare.Read, True, "")
                    db.Insert(DefName, src, True)
                End Using
            End If
            Dim btr As BlockTableRecord = ta.GetObject(bt(DefName), OpenMode.ForRead)
            Dim br As New BlockReference(Position, btr.ObjectId)
            br.ScaleFactors = Scale
            br.Rotation = Rotation
            If Not LayerId.IsNull Then br.LayerId = LayerId
            Dim id As ObjectId = Space.AppendEntity(br)
            ta.AddNewlyCreatedDBObject(br, True)
            For Each entId As ObjectId In btr
                Dim ent As Entity = ta.GetObject(entId, OpenMode.ForRead)
                If TypeOf ent Is AttributeDefinition Then
                    Dim att As New AttributeReference
                    att.SetAttributeFromBlock(ent, br.BlockTransform)
                    br.AttributeCollection.AppendAttribute(att)
                    ta.AddNewlyCreatedDBObject(att, True)
                End If
            Next
            Return id
        End Function

        ''' <summary>The same insertion into the space given, or into the document's model space for Nothing.</summary>
        Public Function BlockRefInsert(ByVal ta As Transaction, ByVal AcadDoc As Bricscad.ApplicationServices.Document, ByVal Space As BlockTableRecord, ByVal BlockName As String, ByVal Position As Point3d, ByVal LayerId As ObjectId,
                                       ByVal Scale As Scale3d, ByVal Rotation As Double, Optional ByVal Flag As Boolean = True, Optional ByVal MsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.All) As ObjectId
            If Space Is Nothing Then Space = getModelSpace(ta, AcadDoc.Database, OpenMode.ForWrite)
            Return BlockRefInsert(ta, Space, BlockName, Position, LayerId, Scale, Rotation, Flag, MsgType)
        End Function

        ''' <summary>
        ''' The points of the curve: every vertex, and in place of each arc segment the points of a
        ''' chain that stays within Tolerance of the arc.
        ''' </summary>
        Public Function CurveToPoints_SegArcsOnly(ByVal Curve As Curve, ByVal Tolerance As Double) As Point3dCollection
            Dim pl As Polyline = Curve
            Dim pts As New Point3dCollection
            Dim n As Integer = pl.NumberOfVertices
            For i As Integer = 0 To n - 1
                pts.Add(pl.GetPoint3dAt(i))
                Dim bulge As Double = pl.GetBulgeAt(i)
                If bulge <> 0 AndAlso (i < n - 1 OrElse pl.Closed) Then
                    Dim p1 As Point3d = pl.GetPoint3dAt(i)
                    Dim p2 As Point3d = pl.GetPoint3dAt((i + 1) Mod n)
                    Dim angle As Double = 4 * Math.Atan(bulge)
                    Dim chord As Double = p1.DistanceTo(p2)
                    Dim radius As Double = chord / (2 * Math.Abs(Math.Sin(angle / 2)))
                    ' The centre lies off the chord's middle, to the left of the chord for a positive bulge.
                    Dim off As Double = 0.5 / Math.Tan(angle / 2)
                    Dim center As New Point3d((p1.X + p2.X) / 2 - (p2.Y - p1.Y) * off, (p1.Y + p2.Y) / 2 + (p2.X - p1.X) * off, p1.Z)
                    Dim startAngle As Double = Math.Atan2(p1.Y - center.Y, p1.X - center.X)
                    Dim maxStep As Double = 2 * Math.Acos(Math.Max(-1, 1 - Tolerance / radius))
                    Dim steps As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Abs(angle) / maxStep)))
                    For k As Integer = 1 To steps - 1
                        Dim a As Double = startAngle + angle * k / steps
                        pts.Add(New Point3d(center.X + radius * Math.Cos(a), center.Y + radius * Math.Sin(a), p1.Z))
                    Next
                End If
            Next
            Return pts
        End Function

    End Module

    ''' <summary>Access to the CAD system's COM side, which differs between its versions.</summary>
    Public Module AcadVersionSpecific

        ''' <summary>The COM document (BricscadApp.AcadDocument) of the drawing.</summary>
        ''' <param name="Flag">Optional; no caller's value explains it, so it does nothing.</param>
        Public Function getAcadDocCOM(ByVal AcadDoc As Bricscad.ApplicationServices.Document, Optional ByVal Flag As Boolean = False) As Object
            Return AcadDoc.AcadDocument
        End Function

    End Module

    Public Module TORTERIOAcConn

        ''' <summary>Sends the command to the active drawing's command line.</summary>
        Public Sub AcSendCommand(ByVal Command As String)
            CType(getAcadDocCOM(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument), BricscadApp.IAcadDocument).SendCommand(Command)
        End Sub

    End Module

End Namespace
