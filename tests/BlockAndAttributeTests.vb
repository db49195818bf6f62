Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' The functions that insert, move and flatten blocks, fill their attributes, build room IDs, send
''' commands and attach xrefs, through the example on hand-written drawings; then the rules they rest
''' on: block insertion from a .dwg file, arc segmentation and rollback.
''' </summary>
Public Class BlockAndAttributeTests

    ''' <summary>Attribute elements of "TAG=value" or "TAG=value@x,y", all 0.25 high.</summary>
    Private Shared Function Attribs(ParamArray atts As String()) As String
        ' Each spec is split at "=" into tag and value, and the value at "@" into text and
        ' position. So "NUMMER=012345@1,1" gives tag NUMMER with string 012345 at 1,1. Without "@"
        ' the position is 0,0, and "ID=" gives an empty string, which the tests use for attributes
        ' a function must fill.
        Return String.Concat(atts.Select(Function(a)
            Dim tv As String() = a.Split("="c), vp As String() = tv(1).Split("@"c)
            Return $"<attrib tag='{tv(0)}' string='{vp(0)}' height='0.25' position='{If(vp.Length > 1, vp(1), "0,0")}'/>"
        End Function))
    End Function

    ''' <summary>
    ''' The attribute elements are nested inside the insert element, so they belong to that
    ''' reference; layer and position pass through as text such as "10,5".
    ''' </summary>
    Private Shared Function Ins(block As String, layer As String, at As String, ParamArray atts As String()) As String
        Return $"<insert block='{block}' layer='{layer}' position='{at}'>" & Attribs(atts) & "</insert>"
    End Function

    ''' <summary>
    ''' The file is read again on each call, so the list shows the drawing as saved by the last Run.
    ''' Several tests index it, relying on its order following the order in which the inserts were
    ''' written.
    ''' </summary>
    Private Shared Function Refs(file As String) As List(Of BlockReference)
        Return Entities(Read(file)).OfType(Of BlockReference).ToList()
    End Function

    ''' <summary>
    ''' Atts is a dictionary indexed by tag, so a tag the reference lacks throws
    ''' KeyNotFoundException instead of giving an empty string. Tests that expect a missing
    ''' attribute use ContainsKey instead.
    ''' </summary>
    Private Shared Function Att(br As BlockReference, tag As String) As String
        Return Atts(br)(tag).TextString
    End Function

    ''' <summary>
    ''' Points are compared by distance below 1e-9. The message prints both points with invariant
    ''' culture, for example "expected (5,5,0), got …".
    ''' </summary>
    Private Shared Sub Near(expected As Point3d, actual As Point3d)
        Assert.True(expected.DistanceTo(actual) < 0.000000001, $"expected {expected}, got {actual}")
    End Sub

    <Fact>
    Public Sub BlkByPolyInsertsTheDwgBlockAtThePolylineMiddleWithTheDocumentName()
        Dim dir As String = NewFolder()
        Dim zb As String = Write(Path.Combine(dir, "ZB.dwg"), "<block name='*Model_Space'>
            <attdef tag='ZUSATZINFORMATION_1' string='vorgabe'/><attdef tag='RAUMNR' string='99' position='0,-1'/></block>")
        ' The block drawing's model space holds the attribute definitions. RAUMNR is preset to 99
        ' and must come out empty.
        Dim file As String = Write(Path.Combine(dir, "plan.dwg"), "<block name='*Model_Space'><polyline layer='ARRARAID-G-----B-F--1' closed='true'>
            <vertex at='0,0'/><vertex at='10,0'/><vertex at='10,10'/><vertex at='0,10'/></polyline></block>")
        ' The expected position (5,5) for this 10 by 10 square is both the centre of its extents
        ' and the mean of its four vertices, so the test does not tell those apart. The reference
        ' is expected on ARTREINF-B-----B-F-- although the polyline lies on ARRARAID-G-----B-F--1.
        Assert.True(Run(file, "AcScriptObjects_BlkByPoly", "Destblockname=" & zb))
        Dim br As BlockReference = Refs(file).Single()
        Assert.Equal("ZB", br.Name)
        Near(New Point3d(5, 5, 0), br.Position)
        Assert.Equal("ARTREINF-B-----B-F--", br.Layer)
        ' ZUSATZINFORMATION_1 must hold the drawing's full path in place of the default "vorgabe",
        ' while RAUMNR's default 99 gives way to an empty string.
        Assert.Equal(file, Att(br, "ZUSATZINFORMATION_1"))
        Assert.Equal("", Att(br, "RAUMNR"))
        ' A scale typed with a decimal comma.
        Assert.True(Run(file, "AcScriptObjects_BlkByPoly", "Destblockname=" & zb, "DestblockSkale=0,5"))
        ' The second run adds a second reference at index 1 beside the first. The typed "0,5" must
        ' be read as 0.5.
        Assert.Equal(0.5, Refs(file)(1).ScaleFactors.X)
    End Sub

    <Fact>
    Public Sub DKMIDGenBuildsIdFromKgnrGnrAndGnr2()
        Dim file As String = Write("dkm.dwg", "<block name='*Model_Space'>" & Ins("GN_HMap", "DKM", "0,0", "KGNR=51234", "GNR=567", "GNR2=2", "ID=") & "</block>")
        Assert.True(Run(file, "AcScriptObjects_DKMIDGen"))
        ' KGNR 51234 is padded to six digits and joined with GNR and GNR2 by hyphens:
        ' 051234-567-2.
        Assert.Equal("051234-567-2", Att(Refs(file).Single(), "ID"))
    End Sub

    <Fact>
    Public Sub ThreeDSimLegenSendsTheCommandsComputedFromTheUcsAndRefreezesTheLayer()
        ' The UCS Y axis (0,0.8,-0.6) leaves the XY plane by the angle with sine 0.6 and cosine
        ' 0.8. That is atan(0.6/0.8) ≈ 36.87 degrees, the value the second command must turn back
        ' by. EIS starts out frozen.
        Dim file As String = Write("sim.dwg", "<ucs origin='0,0,0' xaxis='1,0,0' yaxis='0,0.8,-0.6'/><layer name='EIS' frozen='true'/>
            <block name='*Model_Space'><line layer='EIS' start='0,0' end='1,0'/><line layer='OFFEN' start='0,0' end='0,1'/></block>")
        Assert.True(Run(file, "AcScriptObjects_3DSim_Legen"))
        Dim log As List(Of String) = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.CommandLog
        ' Exactly five commands are logged: turn the UCS 90 degrees about Y, rotate everything by
        ' minus that angle, return to the world UCS, show the plan view, and rotate by -0.
        Assert.Equal(5, log.Count)
        Assert.Equal("bks" & vbCr & "ry" & vbCr & "90" & vbCr, log(0))
        ' The VB string keeps \r as two characters, and the regex reads them as a carriage return.
        ' The captured angle must use a dot as decimal separator, since it is parsed with
        ' invariant culture.
        Dim m As Match = Regex.Match(log(1), "^_rotate\ralle\r\r0,0\r-([0-9.]+)\r$")
        Assert.True(m.Success, log(1))
        Assert.InRange(Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture), 36.869, 36.871)
        Assert.Equal({"bks" & vbCr & "W" & vbCr, "_plan" & vbCr & vbCr, "_rotate" & vbCr & "alle" & vbCr & vbCr & "0,0" & vbCr & "-0" & vbCr}, log.Skip(2))
        Dim db As Database = Read(file)
        ' After the run EIS is frozen again, and OFFEN, which was never frozen, stays thawed.
        Assert.True(Record(Of LayerTableRecord)(db, db.LayerTableId, "EIS").IsFrozen)
        Assert.False(Record(Of LayerTableRecord)(db, db.LayerTableId, "OFFEN").IsFrozen)
    End Sub

    <Fact>
    Public Sub MultiblockinsertExplodesTheFolderDrawingsAndPurgesTheirBlocks()
        Dim dir As String = NewFolder()
        Write(Path.Combine(dir, "B1_EG.dwg"), "<layer name='EG_WAND' color='1'/><block name='*Model_Space'><line layer='EG_WAND' start='0,0' end='5,0'/></block>")
        Write(Path.Combine(dir, "B1_OG.dwg"), "<block name='*Model_Space'><polyline layer='OG_WAND'><vertex at='0,0'/><vertex at='0,5'/></polyline></block>")
        ' The target drawing B1.dwg lies in the same folder as the two floor drawings. Only one
        ' line on B1_EIGEN is expected afterwards, so the target must not be inserted into itself.
        Dim file As String = Write(Path.Combine(dir, "B1.dwg"), "<block name='*Model_Space'><line layer='B1_EIGEN' start='0,0' end='1,1'/></block>")
        Assert.True(Run(file, "AcScriptObjects_Multiblockinsert", "TextLFolderayer=" & dir))
        Dim db As Database = Read(file)
        ' The contents of both folder drawings arrive as plain entities on their own layers, and
        ' B1_EG's layer colour 1 is kept.
        Assert.Equal({"B1_EIGEN", "EG_WAND", "OG_WAND"}, Entities(db).Select(Function(e) e.Layer).OrderBy(Function(s) s))
        Assert.Equal(1, Record(Of LayerTableRecord)(db, db.LayerTableId, "EG_WAND").Color.ColorIndex)
        ' Record gives Nothing for a name the table lacks, so these lines check that the blocks
        ' made for the inserted drawings were purged.
        Assert.Null(Record(Of BlockTableRecord)(db, db.BlockTableId, "B1_EG"))
        Assert.Null(Record(Of BlockTableRecord)(db, db.BlockTableId, "B1_OG"))
    End Sub

    <Fact>
    Public Sub Text2BlkPlacesBlocksAtMatchingTextsAndFillsThemFromTheCsvRow()
        Dim dir As String = NewFolder(), csv As String = Path.Combine(dir, "raeume.csv")
        ' Row R1 carries EG-01, the string of the first text; no row mentions EG-02 or XX.
        IO.File.WriteAllLines(csv, {"R1;EG-01;Buero;12.5", "R9;EG-09;Lager;3"})
        Dim file As String = Write(Path.Combine(dir, "t2b.dwg"), "<block name='HB_RA_RAUMBLOCK'>" &
            String.Concat({"RAUMNUTZUNG", "FLAECHE", "TUERSCHILDNUMMER", "RAUM_ID"}.Select(Function(t) $"<attdef tag='{t}' string='?'/>")) & "</block>
            <block name='*Model_Space'><text layer='RAUM-BESCHRIFTUNG' string='EG-01' position='1,2' rotation='30'/>
            <text layer='RAUM-BESCHRIFTUNG' string='EG-02' position='8,2'/><text layer='RAUM-BESCHRIFTUNG' string='XX' position='20,2'/></block>")
        Assert.True(Run(file, "AcScriptObjects_Text2Blk", "CSVFile=" & csv))
        Dim brs As List(Of BlockReference) = Refs(file)
        ' EG-01 and EG-02 get blocks but XX does not. So a matching text can get a block without a
        ' CSV row, keeping its definition defaults, as EG-02's "?" shows.
        Assert.Equal(2, brs.Count)
        Assert.All(brs, Sub(b) Assert.Equal("B_HB_RA_EINF_B", b.Layer))
        Dim eg1 As BlockReference = brs.Single(Function(b) b.Position = New Point3d(1, 2, 0))
        ' The text's 30 degree rotation becomes the block's rotation, π/6 radians, compared to
        ' nine decimals.
        Assert.Equal(Math.PI / 6, eg1.Rotation, 9)
        ' Columns map as follows: the third (use) goes to RAUMNUTZUNG, the fourth (area) to
        ' FLAECHE, the second (the matched text) to TUERSCHILDNUMMER, and the first to RAUM_ID.
        Assert.Equal({"Buero", "12.5", "EG-01", "R1"}, {"RAUMNUTZUNG", "FLAECHE", "TUERSCHILDNUMMER", "RAUM_ID"}.Select(Function(t) Att(eg1, t)))
        Dim eg2 As BlockReference = brs.Single(Function(b) b.Position = New Point3d(8, 2, 0))
        Assert.Equal("?", Att(eg2, "RAUM_ID"))
    End Sub

    <Fact>
    Public Sub WindowRepRightAlignsBreiteAndHoeheAtTheirOldPositionTurnedToZero()
        ' BREITE, HÖHE and TYP sit at (1,2), (1,3) and (1,4), from the Select index i plus 2. Each
        ' is turned 90 degrees with normal (0,0,-1).
        Dim file As String = Write("fsw.dwg", "<block name='*Model_Space'><insert block='FENSTERACHSE' layer='F' position='0,0' rotation='90'>" &
            String.Concat({"BREITE", "HÖHE", "TYP"}.Select(Function(t, i) $"<attrib tag='{t}' string='1' position='1,{i + 2}' rotation='90' normal='0,0,-1'/>")) & "</insert></block>")
        Assert.True(Run(file, "AcScriptObjects_USERSPEC_FSW_WindowRep"))
        Dim a As Dictionary(Of String, AttributeReference) = Atts(Refs(file).Single())
        For Each t As String In {"BREITE", "HÖHE"}
            ' BREITE and HÖHE become right aligned, with their alignment point at the old position
            ' and their rotation set to zero.
            Assert.Equal(TextHorizontalMode.TextRight, a(t).HorizontalMode)
            Near(New Point3d(1, If(t = "BREITE", 2, 3), 0), a(t).AlignmentPoint)
            Assert.Equal(0, a(t).Rotation, 9)
        Next
        ' TYP keeps its left alignment, position and 90 degree rotation; only its normal changes,
        ' ending as +Z like the others.
        Assert.Equal(TextHorizontalMode.TextLeft, a("TYP").HorizontalMode)
        Near(New Point3d(1, 4, 0), a("TYP").Position)
        Assert.Equal(Math.PI / 2, a("TYP").Rotation, 9)
        Assert.All(a.Values, Sub(x) Assert.Equal(New Vector3d(0, 0, 1), x.Normal))
    End Sub

    <Fact>
    Public Sub ViewDoorBlockKeepsTheFirstExplodedPolylineAndFillsRkvTpAndAks()
        ' The definition holds one line and two polylines. Only the first polyline,
        ' (0,0)-(1,0)-(1,2), is expected to survive the explode.
        Dim door As String = "<line start='0,0' end='1,0'/><polyline><vertex at='0,0'/><vertex at='1,0'/><vertex at='1,2'/></polyline><polyline><vertex at='5,5'/><vertex at='6,6'/></polyline>"
        Dim file As String = Write("door.dwg", $"<block name='TUER'>{door}</block><block name='GAR-61-B0-xxx-TURNUMMER'>{door}</block>
            <block name='*Model_Space'><insert block='TUER' layer='TUEREN'/><insert block='TUER' layer='ANDERE' position='50,0'/>
            <insert block='GAR-61-B0-xxx-TURNUMMER' layer='X' position='100,50' rotation='90'>" & Attribs("GAR-TP-Standort=A", "GAR-TP-Objekt=B",
            "GAR-TP-Anlagengruppe=C", "GAR-TP-Anlagennummer=01", "GAR-TP-Baugruppe=D", "GAR-TP-Baugruppennummer=02", "GAR-TURNUMMER-BAUTEIL=B1",
            "GAR-TURNUMMER-EBENE=E2", "GAR-TURNUMMER-MODUL=M3", "GAR-TURNUMMER-AKS-NR=10", "GAR-TURNUMMER-NUMMER=5", "RKV-TP=", "RKV-AKS=") & "</insert></block>")
        Assert.True(Run(file, "AcScriptObjects_USERSPEC_View_DoorBlock"))
        Dim ents As List(Of Entity) = Entities(Read(file))
        Dim pl As Polyline = ents.OfType(Of Polyline).Single()
        Assert.Equal("GAR-35-B0-683-TURFLAECHE", pl.Layer)
        Assert.Equal(3, pl.NumberOfVertices)
        ' The GAR block at (100,50), turned 90 degrees, maps the local vertex (1,2) to (-2,1) +
        ' (100,50) = (98,51). The default run explodes only that reference, not the two TUER ones.
        Near(New Point3d(98, 51, 0), pl.GetPoint3dAt(2))
        Assert.Empty(ents.OfType(Of Line))
        Dim br As BlockReference = ents.OfType(Of BlockReference).Single(Function(b) b.Layer = "X")
        ' RKV-TP joins Standort with Objekt, Anlagengruppe with Anlagennummer, and Baugruppe with
        ' Baugruppennummer, separated by dots: AB.C01.D02.
        Assert.Equal("AB.C01.D02", Att(br, "RKV-TP"))
        ' RKV-AKS is BAUTEIL, EBENE, MODUL and AKS-NR separated by spaces, with NUMMER after a
        ' dot: B1 E2 M3 10.5.
        Assert.Equal("B1 E2 M3 10.5", Att(br, "RKV-AKS"))
        ' Block name and layer filters: only TUER references on TUEREN.
        Assert.True(Run(file, "AcScriptObjects_USERSPEC_View_DoorBlock", "SourceBlkName=TUER", "SourceBlkLayer=TUEREN"))
        ' The first run's polyline stays, and the TUER reference on TUEREN at the origin adds
        ' (1,2). The one on ANDERE, which would give (51,2), is filtered out.
        Assert.Equal({"(98,51)", "(1,2)"}, Entities(Read(file)).OfType(Of Polyline).Select(Function(p) p.GetPoint2dAt(2).ToString()))
    End Sub

    <Fact>
    Public Sub BlockBaseMoveBigMovesTheRoomBlockOntoTheRoomNumberWithTheSameNummer()
        ' The drawing has room block 012345 at the origin with NUMMER at (1,1), number block
        ' 012345 at (10,5), and room block 999999 at (3,3) with no number block to match.
        Dim file As String = Write("move.dwg", "<block name='*Model_Space'>" & Ins("BodenBIG4_mod", "B_126A", "0,0", "NUMMER=012345@1,1") &
            Ins("BIG-Raumnr", "B_126A", "10,5", "NUMMER=012345") & Ins("BodenBIG4_mod", "B_126A", "3,3", "NUMMER=999999") & "</block>")
        Assert.True(Run(file, "AcScriptObjects_BlockBaseMoveBIG"))
        Dim brs As List(Of BlockReference) = Refs(file)
        ' The matching room block moves by (10,5), and its attribute moves with it from (1,1) to
        ' (11,6). The number block and the unmatched room block stay where they were.
        Near(New Point3d(10, 5, 0), brs(0).Position)
        Near(New Point3d(11, 6, 0), Atts(brs(0))("NUMMER").Position)
        Near(New Point3d(10, 5, 0), brs(1).Position)
        Near(New Point3d(3, 3, 0), brs(2).Position)
    End Sub

    ''' <summary>The drawing of IDGenBig: a floor block with RAUM_ID P and room blocks with the numbers given.</summary>
    Private Shared Function IdGenDrawing(ParamArray rooms As String()) As String
        ' Each room string is split at spaces into attribute specs, so no value may contain a
        ' space. The floor block comes first, so room references start at index 1 of Refs.
        Return Write("A_B_C_EG.dwg", "<block name='*Model_Space'>" & Ins("BIG_GESCHOSSTRAKT", "B_126A_GESCH", "0,0", "RAUM_ID=P") &
            String.Concat(rooms.Select(Function(r) Ins("BodenBIG4_mod", "B_126A", "0,0", r.Split(" "c)))) & "</block>")
    End Function

    <Fact>
    Public Sub IDGenBigWritesRaumIdBelowAnmerkungOrOverwritesIt()
        Dim file As String = IdGenDrawing("Nummer=012345 Anmerkung=a@1,2", "Nummer=111222 Anmerkung=b@0,0 RAUM_ID=alt")
        Assert.True(Run(file, "AcScriptObjects_IDGenBig"))
        Dim brs As List(Of BlockReference) = Refs(file)
        Dim neu As AttributeReference = Atts(brs(1))("RAUM_ID")
        ' Nummer 012345 is cut into two groups of three after the floor block's P: P-012-345.
        Assert.Equal("P-012-345", neu.TextString)
        Assert.Equal("B_RKVID", neu.Layer)
        ' A missing RAUM_ID is added on B_RKVID, 1.5 text heights below Anmerkung at the same X: y
        ' = 2 - 1.5 × 0.25 = 1.625.
        Near(New Point3d(1, 2 - 1.5 * 0.25, 0), neu.Position)
        ' The second room's existing RAUM_ID, alt, is overwritten with the new ID.
        Assert.Equal("P-111-222", Att(brs(2), "RAUM_ID"))
    End Sub

    <Fact>
    Public Sub RaumNummerBigJoinsTheLastTwoPartsOrChangesNoBlock()
        Dim good As String = Ins("HB_RA_RAUMBLOCK", "R", "0,0", "RAUM_ID=090881-001-XX-012-345", "Raumbuchnummer=")
        Dim file As String = Write("rn.dwg", "<block name='*Model_Space'>" & good & "</block>")
        Assert.True(Run(file, "AcScriptObjects_RaumNummerBig"))
        ' Raumbuchnummer joins the last two hyphen parts: 012 and 345 give 012345.
        Assert.Equal("012345", Att(Refs(file).Single(), "Raumbuchnummer"))
        file = Write("rn.dwg", "<block name='*Model_Space'>" & good & Ins("HB_RA_RAUMBLOCK", "R", "0,0", "RAUM_ID=090881-001", "Raumbuchnummer=") & "</block>")
        ' With a second block whose RAUM_ID has only two parts, the run fails. The good block also
        ' keeps its empty Raumbuchnummer, so the whole run is undone, not just the bad block
        ' skipped.
        Assert.False(Run(file, "AcScriptObjects_RaumNummerBig"))
        Assert.All(Refs(file), Sub(b) Assert.Equal("", Att(b, "Raumbuchnummer")))
    End Sub

    <Fact>
    Public Sub KombiWestIdRewritesCharacters15To17AndSkipsATooShortValue()
        Dim file As String = Write("kw.dwg", "<block name='*Model_Space'>" &
            Ins("HB_RA_RAUMBLOCK", "B_HB_RA_EINF_B", "0,0", "RAUM_ID=090881-001-EG-A999-12", "TUERSCHILDNUMMER=7") &
            Ins("HB_RA_RAUMBLOCK", "B_HB_RA_EINF_B", "0,0", "RAUM_ID=090881-001-EG-A999-12", "TUERSCHILDNUMMER=1.2") & "</block>")
        Assert.True(Run(file, "AcScriptObjects_KombiWestID"))
        ' In 090881-001-EG-A999-12 the zero-based characters 15 to 17 are 999. TUERSCHILDNUMMER
        ' 1.2 turns them into 012, while the reference with 7 keeps its RAUM_ID unchanged.
        Assert.Equal({"090881-001-EG-A999-12", "090881-001-EG-A012-12"}, Refs(file).Select(Function(b) Att(b, "RAUM_ID")))
    End Sub

    <Fact>
    Public Sub FlattenSegmentsTheArcIntoTheXYPlaneAndCopiesTheBlockAtZeroZ()
        ' The polyline lies at elevation 5 with a half-circle bulge from (0,0) to (10,0). The room
        ' block sits at Z 7, turned 90 degrees, with NAME defined at (0,1).
        Dim file As String = Write("flat.dwg", "<block name='RB'><attdef tag='RAUM_ID'/><attdef tag='NAME' position='0,1'/></block>
            <block name='*Model_Space'><polyline layer='B_HB_RA_NGFL_G' elevation='5'><vertex at='0,0' bulge='1'/><vertex at='10,0'/><vertex at='10,5'/></polyline>" &
            "<insert block='RB' layer='B_HB_RA_EINF_B' position='3,4,7' rotation='90'>" & Attribs("RAUM_ID=R1@3,4,7", "NAME=Flur@3,5,7") & "</insert></block>")
        Assert.True(Run(file, "AcScriptObjects_CAFMDIV_TORTERIOFlatten_TORTERIO"))
        Dim ents As List(Of Entity) = Entities(Read(file))
        Dim pl As Polyline = ents.OfType(Of Polyline).Single()
        ' The arc must come back as straight segments: every bulge is zero, there are more than
        ' five vertices, and the start and last two vertices are unchanged.
        Assert.Equal(0, pl.Elevation)
        Assert.Equal("B_HB_RA_NGFL_G", pl.Layer)
        Assert.True(pl.NumberOfVertices > 5)
        Assert.All(Enumerable.Range(0, pl.NumberOfVertices), Sub(i) Assert.Equal(0, pl.GetBulgeAt(i)))
        Assert.Equal({"(0,0)", "(10,0)", "(10,5)"}, {0, pl.NumberOfVertices - 2, pl.NumberOfVertices - 1}.Select(Function(i) pl.GetPoint2dAt(i).ToString()))
        Dim copy As BlockReference = ents.OfType(Of BlockReference).Single(Function(b) b.Layer = "B_HB_RA_EINF_B")
        ' The copy lies at Z 0 on the insertion layer itself.
        Near(New Point3d(3, 4, 0), copy.Position)
        Assert.Equal({"R1", "Flur"}, {Att(copy, "RAUM_ID"), Att(copy, "NAME")})
        ' NAME is placed from its definition offset (0,1) turned 90 degrees: (-1,0) + (3,4) =
        ' (2,4). It is not taken from the original attribute at (3,5,7).
        Near(New Point3d(2, 4, 0), Atts(copy)("NAME").Position)
        ' The original reference stays at (3,4,7) but moves to the layer with suffix _ORI.
        Near(New Point3d(3, 4, 7), ents.OfType(Of BlockReference).Single(Function(b) b.Layer = "B_HB_RA_EINF_B_ORI").Position)
    End Sub

    <Fact>
    Public Sub XRefStapelStacksEveryMatchingDwgAsXrefOnDestLayer()
        Dim dir As String = NewFolder()
        ' c.dwg lies in a subfolder, so the search must descend into subfolders to find all three
        ' drawings.
        For Each f As String In {"a.dwg", "b.dwg", Path.Combine("sub", "c.dwg")}
            Write(Path.Combine(dir, f), "<block name='*Model_Space'><line start='0,0' end='1,0'/></block>")
        Next
        Dim file As String = Write("stapel.dwg", "")
        Assert.True(Run(file, "AcScriptObjects_XRefStapel", "SearchPath=" & dir, "DestLayer=XR"))
        Dim brs As List(Of BlockReference) = Refs(file)
        ' The xrefs are stacked 60 apart in Z. The values are sorted before comparing, so which
        ' file gets which height is not checked; the array is Double because of 0.0.
        Assert.Equal({0.0, 60, 120}, brs.Select(Function(b) b.Position.Z).OrderBy(Function(z) z))
        Assert.Equal({"a", "b", "c"}, brs.Select(Function(b) b.Name).OrderBy(Function(n) n))
        Assert.All(brs, Sub(b) Assert.Equal("XR", b.Layer))
        Assert.All(brs, Sub(b) Assert.True(Record(Of BlockTableRecord)(b.Database, b.Database.BlockTableId, b.Name).IsFromExternalReference))
        ' The target is rewritten empty, so the filtered run starts without the earlier xrefs.
        file = Write("stapel.dwg", "")
        Assert.True(Run(file, "AcScriptObjects_XRefStapel", "SearchPath=" & dir, "SearchFilter=a*"))
        Assert.Equal("a", Refs(file).Single().Name)
        ' Without a search path the run fails and file dialogs are switched on again.
        Assert.False(Run(file, "AcScriptObjects_XRefStapel", "SearchPath=" & Path.Combine(dir, "fehlt")))
        ' A missing search folder fails the run, and the last logged command sets FILEDIA back to
        ' 1.
        Assert.Equal("filedia" & vbCr & "1" & vbCr, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.CommandLog.Last())
    End Sub

    <Fact>
    Public Sub BlockRefInsert_FromDwgPlacesAttributesFromTheDefinitionsBringsItsLayersAndReusesTheBlock()
        Dim dir As String = NewFolder()
        ' NR is defined at (2,0) on ZB_INNEN with colour 3. The line uses ZB_LINIE, which has no
        ' layer element in the block drawing.
        Dim zb As String = Write(Path.Combine(dir, "ZB.dwg"), "<layer name='ZB_INNEN' color='3'/><block name='*Model_Space'>
            <attdef tag='NR' string='99' position='2,0' layer='ZB_INNEN'/><line layer='ZB_LINIE' start='0,0' end='1,0'/></block>")
        ' The document is opened directly, and the helpers are called inside its own transaction
        ' without Run.
        Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.Open(Write(Path.Combine(dir, "plan.dwg"), ""))
        Using ta As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)
            Dim id As ObjectId = TORTERIOAcTools.BlockRefInsert(ta, ms, zb, New Point3d(10, 10, 0), ObjectId.Null, New Scale3d(2, 2, 2), Math.PI / 2)
            Dim nr As AttributeReference = Atts(DirectCast(ta.GetObject(id, OpenMode.ForRead), BlockReference))("NR")
            Assert.Equal("99", nr.TextString)
            ' Scale 2 and a quarter turn map the definition offset (2,0) to (4,0) and then (0,4).
            ' So NR lands at (10,10) + (0,4) = (10,14) with rotation π/2.
            Near(New Point3d(10, 14, 0), nr.Position)
            Assert.Equal(Math.PI / 2, nr.Rotation, 9)
            ' Both layers of the block drawing must exist in the target afterwards, ZB_INNEN with
            ' its colour 3.
            Assert.Equal(3, TORTERIOAcTools.getLayerDef(ta, doc.Database, "ZB_INNEN").Color.ColorIndex)
            Assert.NotNull(TORTERIOAcTools.getLayerDef(ta, doc.Database, "ZB_LINIE"))
            Dim again As ObjectId = TORTERIOAcTools.BlockRefInsert(ta, ms, zb, Point3d.Origin, ObjectId.Null, New Scale3d(1, 1, 1), 0)
            ' A second insert from the same file must reuse the block definition made by the first
            ' instead of adding another.
            Assert.Equal(DirectCast(ta.GetObject(id, OpenMode.ForRead), BlockReference).BlockTableRecord, DirectCast(ta.GetObject(again, OpenMode.ForRead), BlockReference).BlockTableRecord)
            ta.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub BlockRefInsert_MissingDwgGivesNullSoBlkByPolyInsertsNothing()
        Dim file As String = Write("plan.dwg", "<block name='*Model_Space'><polyline layer='ARRARAID-G-----B-F--1'><vertex at='0,0'/><vertex at='2,0'/></polyline></block>")
        ' A missing block file does not fail the run: Run returns True, nothing is inserted, and
        ' Output names the file.
        Assert.True(Run(file, "AcScriptObjects_BlkByPoly", "Destblockname=" & Path.Combine(NewFolder(), "fehlt.dwg")))
        Assert.Empty(Refs(file))
        Assert.Contains("fehlt.dwg", Output)
    End Sub

    <Fact>
    Public Sub CurveToPoints_KeepsVerticesAndSegmentsEachArcWithinTheToleranceIncludingTheClosingOne()
        ' The polyline runs straight from (0,0) to (10,0), then from (10,0) to (10,10) with bulge
        ' -0.5, straight to (0,10), and closes to (0,0) with bulge 1.
        Dim file As String = Write("arc.dwg", "<block name='*Model_Space'><polyline closed='true'>
            <vertex at='0,0'/><vertex at='10,0' bulge='-0.5'/><vertex at='10,10'/><vertex at='0,10' bulge='1'/></polyline></block>")
        Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.Open(file)
        Dim pts As List(Of Point3d)
        Using ta As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' Model space holds only the polyline, so Single picks it.
            Dim pl As Polyline = ta.GetObject(TORTERIOAcTools.getModelSpace(ta, doc.Database).Single(), OpenMode.ForRead)
            pts = TORTERIOAcTools.CurveToPoints_SegArcsOnly(pl, 0.05).ToList()
            ta.Commit()
        End Using
        ' Points are found with Point3d's =, within 1e-10, and FindIndex gives -1 for a vertex
        ' that is missing.
        Dim at As Func(Of Double, Double, Integer) = Function(x, y) pts.FindIndex(Function(p) p = New Point3d(x, y, 0))
        ' The straight first segment adds no points, so (10,0) follows (0,0) directly.
        Assert.Equal({0, 1}, {at(0, 0), at(10, 0)})
        Dim i10 As Integer = at(10, 10)
        ' i10 > 3 needs at least two points inside the first arc. (0,10) must follow (10,10) at
        ' once, and at least two points must come after (0,10), so the closing arc is segmented
        ' too.
        Assert.True(i10 > 3)
        Assert.Equal(i10 + 1, at(0, 10))
        Assert.True(pts.Count > i10 + 3)
        ' Clockwise arc (bulge -0.5) from (10,0) to (10,10): radius 6.25 about (13.75,5); closing
        ' counter-clockwise half circle from (0,10) to (0,0) about (0,5).
        For Each arc As Tuple(Of List(Of Point3d), Point3d, Double) In {
                Tuple.Create(pts.GetRange(1, i10), New Point3d(13.75, 5, 0), 6.25),
                Tuple.Create(pts.Skip(i10 + 1).Concat({pts(0)}).ToList(), New Point3d(0, 5, 0), 5.0)}
            Dim ps As List(Of Point3d) = arc.Item1
            ' Every point lies on its circle to nine decimals. For bulge b on chord c the radius
            ' is c(1+b²)/(4|b|), so the first arc gives 10 × 1.25 / 2 = 6.25.
            Assert.All(ps, Sub(p) Assert.Equal(arc.Item3, p.DistanceTo(arc.Item2), 9))
            ' Inner points must lie left of their chord: the first arc bows in to x = 13.75 - 6.25
            ' = 7.5, and the half circle bows out to x = -5.
            Assert.All(ps.Skip(1).Take(ps.Count - 2), Sub(p) Assert.True(p.X < If(arc.Item3 = 5, 0, 10)))
            For k As Integer = 1 To ps.Count - 1
                Dim mid As New Point3d((ps(k - 1).X + ps(k).X) / 2, (ps(k - 1).Y + ps(k).Y) / 2, 0)
                ' Each chord's midpoint lies inside the circle by the chord's sagitta, which must
                ' not exceed the tolerance 0.05 passed to CurveToPoints_SegArcsOnly.
                Assert.InRange(arc.Item3 - mid.DistanceTo(arc.Item2), 0, 0.05)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Rollback_AFunctionThatThrowsMidwayLeavesChangesAdditionsAndNewLayersUndone()
        ' The first two rooms are valid, but the third has Nummer 12, and the run is expected to
        ' fail.
        Dim file As String = IdGenDrawing("Nummer=012345 Anmerkung=a RAUM_ID=alt", "Nummer=111222 Anmerkung=b", "Nummer=12 Anmerkung=c")
        Assert.False(Run(file, "AcScriptObjects_IDGenBig"))
        Dim brs As List(Of BlockReference) = Refs(file)
        ' Whatever was written for the valid rooms is undone: alt stays, the second room gets no
        ' RAUM_ID, the layer B_RKVID is not left behind, and Output reports Error.
        Assert.Equal("alt", Att(brs(1), "RAUM_ID"))
        Assert.False(Atts(brs(2)).ContainsKey("RAUM_ID"))
        Dim db As Database = Read(file)
        Assert.Null(Record(Of LayerTableRecord)(db, db.LayerTableId, "B_RKVID"))
        Assert.Contains("Error", Output)
    End Sub

End Class
