' Stand-in of the CAD system's drawing file: a plain XML text of this stand-in's own that a person
' can write by hand (the README shows it). Files keep the .dwg name the project uses. It is not the
' CAD system's file format.
Imports System.Globalization
Imports System.Xml.Linq
Imports Teigha.Geometry
Imports Teigha.Colors

Namespace Teigha.DatabaseServices

    ''' <summary>
    ''' Loads a drawing from an XML document of linetype, layer, ucs and block elements and saves it
    ''' back to one, which is not the binary DWG format the CAD system's database reads and writes.
    ''' Read takes linetypes, defaults, layers and the UCS first, then gives each block its origin
    ''' and path in one pass and appends its entities in a second. Any layer or block an entity
    ''' names is then already in place, or is created by name.
    ''' </summary>
    Friend Module DrawingFile
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Public Sub Read(db As Database, fileName As String)
            Dim root As XElement = XDocument.Load(fileName).Root
            For Each e As XElement In root.Elements("linetype")
                db.pLinetypeTable.Add(New LinetypeTableRecord() With {.Name = Attr(e, "name"), .AsciiDescription = Attr(e, "description"), .Pattern = Attr(e, "pattern")})
            Next
            db.AddDefaults()
            For Each e As XElement In root.Elements("layer")
                Dim lay As LayerTableRecord = LayerOf(db, Attr(e, "name"))
                lay.Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(Attr(e, "color", "7")))
                lay.LinetypeObjectId = db.pLinetypeTable(Attr(e, "linetype", "Continuous"))
                lay.IsFrozen = CBool(Attr(e, "frozen", "false")) : lay.IsOff = CBool(Attr(e, "off", "false"))
                lay.IsLocked = CBool(Attr(e, "locked", "false"))
            Next
            Dim ucs As XElement = root.Element("ucs")
            If ucs IsNot Nothing Then
                Dim x As Vector3d = Pt(Attr(ucs, "xaxis", "1,0,0")).GetAsVector, y As Vector3d = Pt(Attr(ucs, "yaxis", "0,1,0")).GetAsVector
                db.Ucs = Matrix3d.AlignCoordinateSystem(Pt(Attr(ucs, "origin", "0,0,0")), x, y, x.CrossProduct(y))
            End If
            For Each e As XElement In root.Elements("block")
                Dim btr As BlockTableRecord = BlockOf(db, Attr(e, "name"))
                btr.Origin = Pt(Attr(e, "origin", "0,0,0")) : btr.PathName = Attr(e, "path")
            Next
            For Each e As XElement In root.Elements("block")
                Dim btr As BlockTableRecord = BlockOf(db, Attr(e, "name"))
                For Each ee As XElement In e.Elements()
                    ReadEntity(db, btr, ee)
                Next
            Next
        End Sub

        Private Function BlockOf(db As Database, name As String) As BlockTableRecord
            If Not db.pBlockTable.Has(name) Then db.pBlockTable.Add(New BlockTableRecord() With {.Name = name})
            Return DirectCast(db.pBlockTable(name).Target, BlockTableRecord)
        End Function
        Private Function LayerOf(db As Database, name As String) As LayerTableRecord
            If Not db.pLayerTable.Has(name) Then db.pLayerTable.Add(New LayerTableRecord() With {.Name = name, .LinetypeObjectId = db.pLinetypeTable("Continuous")})
            Return DirectCast(db.pLayerTable(name).Target, LayerTableRecord)
        End Function

        Private Sub ReadEntity(db As Database, btr As BlockTableRecord, e As XElement)
            Dim ent As Entity
            Select Case e.Name.LocalName
                Case "line"
                    ent = New Line(Pt(Attr(e, "start")), Pt(Attr(e, "end")))
                Case "polyline"
                    Dim pl As New Polyline() With {.Closed = CBool(Attr(e, "closed", "false")), .Elevation = Num(Attr(e, "elevation", "0"))}
                    For Each v As XElement In e.Elements("vertex")
                        Dim p As Point3d = Pt(Attr(v, "at"))
                        pl.AddVertexAt(pl.NumberOfVertices, New Point2d(p.X, p.Y), Num(Attr(v, "bulge", "0")), Num(Attr(v, "startwidth", "0")), Num(Attr(v, "endwidth", "0")))
                    Next
                    ent = pl
                Case "text"
                    ent = ReadText(New DBText(), e)
                Case "attdef"
                    ent = ReadText(New AttributeDefinition() With {.Tag = Attr(e, "tag"), .Prompt = Attr(e, "prompt")}, e)
                Case "insert"
                    Dim s As Point3d = Pt(Attr(e, "scale", "1,1,1"))
                    ent = New BlockReference(Pt(Attr(e, "position", "0,0,0")), BlockOf(db, Attr(e, "block")).ObjectId) With {
                        .Rotation = Num(Attr(e, "rotation", "0")) * Math.PI / 180, .ScaleFactors = New Scale3d(s.X, s.Y, s.Z)}
                Case Else
                    ' Any element name other than these five fails the whole read, where a DWG
                    ' file can hold any entity type.
                    Throw New Runtime.Exception("Unknown drawing element <" & e.Name.LocalName & ">")
            End Select
            ent.Layer = LayerOf(db, Attr(e, "layer", "0")).Name
            ent.Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(Attr(e, "color", "256")))
            ent.Linetype = Attr(e, "linetype", "ByLayer")
            btr.AppendEntity(ent)
            For Each a As XElement In e.Elements("attrib")
                Dim att As AttributeReference = ReadText(New AttributeReference() With {.Tag = Attr(a, "tag")}, a)
                att.Layer = LayerOf(db, Attr(a, "layer", ent.Layer)).Name
                DirectCast(ent, BlockReference).AttributeCollection.AppendAttribute(att)
            Next
        End Sub

        Private Function ReadText(Of TText As DBText)(t As TText, e As XElement) As TText
            t.Position = Pt(Attr(e, "position", "0,0,0"))
            t.AlignmentPoint = Pt(Attr(e, "alignment", "0,0,0"))
            t.TextString = Attr(e, "string")
            t.Height = Num(Attr(e, "height", "2.5"))
            t.Rotation = Num(Attr(e, "rotation", "0")) * Math.PI / 180
            t.HorizontalMode = DirectCast([Enum].Parse(GetType(TextHorizontalMode), Attr(e, "halign", "TextLeft")), TextHorizontalMode)
            Dim n As Point3d = Pt(Attr(e, "normal", "0,0,1"))
            t.Normal = New Vector3d(n.X, n.Y, n.Z)
            Return t
        End Function

        Public Sub Write(db As Database, fileName As String)
            Dim root As New XElement("drawing")
            Dim ucs As CoordinateSystem3d = db.Ucs.CoordinateSystem3d
            root.Add(New XElement("ucs", New XAttribute("origin", P(ucs.Origin)), New XAttribute("xaxis", V(ucs.Xaxis)), New XAttribute("yaxis", V(ucs.Yaxis))))
            For Each ltr As LinetypeTableRecord In Records(Of LinetypeTableRecord)(db.pLinetypeTable)
                root.Add(New XElement("linetype", New XAttribute("name", ltr.Name), New XAttribute("description", ltr.AsciiDescription), New XAttribute("pattern", ltr.Pattern)))
            Next
            For Each lay As LayerTableRecord In Records(Of LayerTableRecord)(db.pLayerTable)
                root.Add(New XElement("layer", New XAttribute("name", lay.Name), New XAttribute("color", lay.Color.ColorIndex), New XAttribute("linetype", lay.LinetypeName),
                                      New XAttribute("frozen", lay.IsFrozen), New XAttribute("off", lay.IsOff), New XAttribute("locked", lay.IsLocked)))
            Next
            For Each btr As BlockTableRecord In Records(Of BlockTableRecord)(db.pBlockTable)
                Dim b As New XElement("block", New XAttribute("name", btr.Name), New XAttribute("origin", P(btr.Origin)))
                If btr.IsFromExternalReference Then b.Add(New XAttribute("path", btr.PathName))
                For Each id As ObjectId In btr
                    b.Add(WriteEntity(DirectCast(id.Target, Entity)))
                Next
                root.Add(b)
            Next
            root.Save(fileName)
        End Sub

        Private Function Records(Of T As SymbolTableRecord)(table As SymbolTable) As IEnumerable(Of T)
            Return table.Select(Function(id) DirectCast(id.Target, T))
        End Function

        ''' <summary>
        ''' Colour is kept as an index only, and width factor and polyline normal are not written,
        ''' so none of these survive a save and reload the way they do in a DWG file.
        ''' </summary>
        Private Function WriteEntity(ent As Entity) As XElement
            Dim e As New XElement(ent.DxfName.ToLower.Replace("lwpolyline", "polyline"))
            e.Add(New XAttribute("layer", ent.Layer), New XAttribute("color", ent.Color.ColorIndex), New XAttribute("linetype", ent.Linetype))
            If TypeOf ent Is Line Then
                Dim l As Line = DirectCast(ent, Line)
                e.Add(New XAttribute("start", P(l.StartPoint)), New XAttribute("end", P(l.EndPoint)))
            ElseIf TypeOf ent Is Polyline Then
                Dim pl As Polyline = DirectCast(ent, Polyline)
                e.Add(New XAttribute("closed", pl.Closed), New XAttribute("elevation", N(pl.Elevation)))
                For Each v As Polyline.Vertex In pl.Verts
                    e.Add(New XElement("vertex", New XAttribute("at", N(v.Point.X) & "," & N(v.Point.Y)), New XAttribute("bulge", N(v.Bulge)),
                                       New XAttribute("startwidth", N(v.StartWidth)), New XAttribute("endwidth", N(v.EndWidth))))
                Next
            ElseIf TypeOf ent Is DBText Then
                WriteText(e, DirectCast(ent, DBText))
            ElseIf TypeOf ent Is BlockReference Then
                Dim br As BlockReference = DirectCast(ent, BlockReference)
                e.Add(New XAttribute("block", br.Name), New XAttribute("position", P(br.Position)), New XAttribute("rotation", N(br.Rotation * 180 / Math.PI)),
                      New XAttribute("scale", N(br.ScaleFactors.X) & "," & N(br.ScaleFactors.Y) & "," & N(br.ScaleFactors.Z)))
                For Each id As ObjectId In br.AttributeCollection
                    Dim att As AttributeReference = DirectCast(id.Target, AttributeReference)
                    ' An attribute reference keeps only its layer and text fields, so its colour
                    ' and linetype are dropped, unlike in a DWG file.
                    Dim a As New XElement("attrib", New XAttribute("layer", att.Layer))
                    WriteText(a, att)
                    e.Add(a)
                Next
            End If
            Return e
        End Function

        Private Sub WriteText(e As XElement, t As DBText)
            If TypeOf t Is AttributeReference Then e.Add(New XAttribute("tag", DirectCast(t, AttributeReference).Tag))
            If TypeOf t Is AttributeDefinition Then e.Add(New XAttribute("tag", DirectCast(t, AttributeDefinition).Tag), New XAttribute("prompt", DirectCast(t, AttributeDefinition).Prompt))
            e.Add(New XAttribute("string", t.TextString), New XAttribute("position", P(t.Position)), New XAttribute("alignment", P(t.pAlignment)),
                  New XAttribute("height", N(t.Height)), New XAttribute("rotation", N(t.Rotation * 180 / Math.PI)), New XAttribute("halign", t.HorizontalMode.ToString),
                  New XAttribute("normal", V(t.Normal)))
        End Sub

        Private Function Attr(e As XElement, name As String, Optional fallback As String = "") As String
            Return If(e.Attribute(name)?.Value, fallback)
        End Function
        Private Function Num(s As String) As Double
            Return Double.Parse(s, Inv)
        End Function
        Private Function Pt(s As String) As Point3d
            Dim c As Double() = s.Split(","c).Select(Function(x) Num(x)).ToArray()
            Return New Point3d(c(0), c(1), If(c.Length > 2, c(2), 0))
        End Function
        Private Function N(d As Double) As String
            Return d.ToString("R", Inv)
        End Function
        Private Function P(pt As Point3d) As String
            Return N(pt.X) & "," & N(pt.Y) & "," & N(pt.Z)
        End Function
        Private Function V(vec As Vector3d) As String
            Return N(vec.X) & "," & N(vec.Y) & "," & N(vec.Z)
        End Function
    End Module

End Namespace
