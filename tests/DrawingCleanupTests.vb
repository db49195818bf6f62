Imports System.Globalization
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' The functions that rename, rewrite, join, change, erase and explode what a drawing holds, through
''' the example, each on a hand-written drawing; then the rules they rest on: the selection filter,
''' attribute lookup without case, and rollback when a function fails midway.
''' </summary>
Public Class DrawingCleanupTests

    <Fact>
    Public Sub AddFileName2BlkPrefixesMatchingBlockNamesWithTheFileName()
        Dim file As String = Write("EG_Plan.dwg", "<block name='Tuer'/><block name='Fenster'/>")
        ' Without a BlkNameFilter the function returns False, and the next assertion shows nothing
        ' was renamed.
        Assert.False(Run(file, "AcScriptObjects_AddFileName2Blk"))
        Assert.Equal({"*Model_Space", "*Paper_Space", "Tuer", "Fenster"}, BlockNames(file))
        ' "t*" matches "Tuer" without regard to case, but not "Fenster". The prefix is the file
        ' name without its extension, EG_Plan, joined by an underscore.
        Assert.True(Run(file, "AcScriptObjects_AddFileName2Blk", "BlkNameFilter=t*"))
        Assert.Equal({"*Model_Space", "*Paper_Space", "EG_Plan_Tuer", "Fenster"}, BlockNames(file))
        ' A plain wildcard renames every block but the spaces and anonymous blocks.
        file = Write("EG_Plan.dwg", "<block name='Tuer'/><block name='*U12'/>")
        Assert.True(Run(file, "AcScriptObjects_AddFileName2Blk", "BlkNameFilter=*"))
        Assert.Equal({"*Model_Space", "*Paper_Space", "EG_Plan_Tuer", "*U12"}, BlockNames(file))
    End Sub

    <Fact>
    Public Sub CALREVEX_HIDChangeRewritesTheIdsOfTheListedDrawingsAndLogsTheRun()
        ' All drawings share one folder, so the CSV rows can carry full paths and the exclude list
        ' can name c.dwg exactly.
        Dim dir As String = NewFolder()
        ' Each drawing gets two references with the same HID {0}: the first always on block
        ' GERAET, the second on block {1}.
        Dim refs As String = "<insert block='GERAET'><attrib tag='HID' string='{0}'/></insert><insert block='{1}'><attrib tag='HID' string='{0}'/></insert>"
        Dim a As String = Write(Path.Combine(dir, "a.dwg"), "<block name='*Model_Space'>" & String.Format(refs, "A1", "SONST") & "</block>")
        Dim b As String = Write(Path.Combine(dir, "b.dwg"), "<block name='*Model_Space'>" & String.Format(refs, "B1", "GERAET") & "</block>")
        Dim c As String = Write(Path.Combine(dir, "c.dwg"), "<block name='*Model_Space'>" & String.Format(refs, "C1", "GERAET") & "</block>")
        Dim missing As String = Path.Combine(dir, "missing.dwg")
        ' The columns are old HID, new HID, drawing, block, info and tag. Row A1 writes the block
        ' in lower case, and row X1 points at a drawing that does not exist.
        Dim rows As String() = {"OLD_HID;NEW_HID;FILE;BLOCK;INFO;TAG", "A1;A2;" & a & ";geraet;x;HID", "B1;B2;" & b & ";GERAET;x;HID",
                                "C1;C2;" & c & ";GERAET;x;HID", "X1;X2;" & missing & ";GERAET;x;HID"}
        IO.File.WriteAllLines(Path.Combine(dir, "hid.csv"), rows)
        ' c.dwg is on the exclude list, so its row must leave it untouched even though the HID and
        ' block match.
        IO.File.WriteAllLines(Path.Combine(dir, "exclude.csv"), {c})

        ' The function runs from an empty host drawing and reaches the target drawings through the
        ' paths in the CSV.
        Assert.True(Run(Write(Path.Combine(dir, "host.dwg"), ""), "AcScriptObjects_CALREVEX_HIDChange",
                        "CSVFile=" & Path.Combine(dir, "hid.csv"), "Files2Excludefile=" & Path.Combine(dir, "exclude.csv")))
        ' In a.dwg only the GERAET reference becomes A2. SONST keeps A1 with the same HID, so the
        ' block column is matched too, without case, since the row says "geraet".
        Assert.Equal({"GERAET A2", "SONST A1"}, HidValues(a))
        ' Both references in b.dwg are GERAET blocks, so both get B2.
        Assert.Equal({"GERAET B2", "GERAET B2"}, HidValues(b))
        Assert.Equal({"GERAET C1", "GERAET C1"}, HidValues(c))
        ' The code writes its logs to My.Application.Info.DirectoryPath: the entry assembly's folder, else the calling (its own) assembly's.
        Dim logs As String = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(If(Reflection.Assembly.GetEntryAssembly(), GetType(TORTERIO.CBox.CBoxBase).Assembly)).DirectoryPath
        ' SavedFiles.log lists only the drawings that were written, in CSV order. The excluded and
        ' the missing drawing are absent.
        Assert.Equal({a, b}, IO.File.ReadAllLines(Path.Combine(logs, "SavedFiles.log")))
        Assert.Equal({missing}, IO.File.ReadAllLines(Path.Combine(logs, "FilesNotfound.log")))
        ' ChangedHID.log repeats every CSV line, header included. Changed rows get ";n" with the
        ' number of references rewritten: 1 in a.dwg, 2 in b.dwg. The excluded and missing rows
        ' get nothing.
        Assert.Equal({rows(0), rows(1) & ";1", rows(2) & ";2", rows(3), rows(4)}, IO.File.ReadAllLines(Path.Combine(logs, "ChangedHID.log")))
    End Sub

    Private Const BlockWithLine As String = "<block name='BA'><text string='x'/><line start='0,0' end='1,0'/><line start='0,0' end='4,0'/></block>"

    <Fact>
    Public Sub Blk2PolylineTurnsEachReferenceIntoAWidePolylineAlongTheBlocksThirdEntity()
        Dim file As String = Write("blk2poly.dwg", BlockWithLine & "<block name='*Model_Space'>
               <insert block='BA' layer='BRANDABSCHNITTE' position='10,0' rotation='90'/>
               <insert block='BA' layer='BRANDABSCHNITTE' position='0,20' scale='2,2,2'/></block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_Blk2Polyline"))
        Dim ms As List(Of Entity) = Entities(Read(file))
        Assert.Equal({"BA BRANDABSCHNITTE", "BA BRANDABSCHNITTE", "Polyline BRANDABSCHNITTE_2014 10,4 10,0", "Polyline BRANDABSCHNITTE_2014 8,20 0,20"}, ms.Select(AddressOf Show))
        ' Every new polyline carries a constant width of 0.2.
        Assert.All(ms.OfType(Of Polyline), Sub(pl) Assert.Equal(0.2, pl.ConstantWidth))
    End Sub

    <Fact>
    Public Sub CombinePolysJoinsPolylinesThatShareAnEndPoint()
        Dim file As String = Write("combine.dwg", "<block name='*Model_Space'>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='5,0'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='0,3'/></polyline></block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_CombinePolys"))
        ' Both polylines start at 0,0, so the second is reversed onto the front of the first. This
        ' leaves one polyline, 0,3 0,0 5,0.
        Assert.Equal({"Polyline BRANDABSCHNITTE_2014 0,3 0,0 5,0"}, Entities(Read(file)).Select(AddressOf Show))
        ' A candidate already joined (start meets end) is not joined again at its start.
        file = Write("combine.dwg", "<block name='*Model_Space'>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='5,0'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='5,5'/><vertex at='10,5'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='5,5'/><vertex at='5,0'/></polyline></block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_CombinePolys"))
        ' The third polyline, 5,5→5,0, is reversed onto the first's end, giving 0,0 5,0 5,5. The
        ' second polyline starts at that new end, 5,5, yet stays separate.
        Assert.Equal({"Polyline BRANDABSCHNITTE_2014 0,0 5,0 5,5", "Polyline BRANDABSCHNITTE_2014 5,5 10,5"}, Entities(Read(file)).Select(AddressOf Show))
        ' A candidate appended at its start (start meets end) is not appended again at its end.
        file = Write("combine.dwg", "<block name='*Model_Space'>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='5,0'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='5,0'/><vertex at='5,5'/></polyline></block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_CombinePolys"))
        ' The second polyline's start 5,0 meets the first's end, so it is appended once, giving
        ' three vertices and no repeated 5,5.
        Assert.Equal({"Polyline BRANDABSCHNITTE_2014 0,0 5,0 5,5"}, Entities(Read(file)).Select(AddressOf Show))
    End Sub

    <Fact>
    Public Sub LayerChangeSetsColourAndLinetypeAndTheEntitiesByLayer_UnknownLinetypeChangesNothing()
        ' The layer starts with colour 1 and DASHED. Two entities on it carry their own colours 5
        ' and 3, and the third line has no layer given.
        Dim file As String = Write("layer.dwg", "<linetype name='DASHED' pattern='A,.5,-.25'/>
             <layer name='Brandschnitte BRS Plan' color='1' linetype='DASHED'/>
             <block name='*Model_Space'>
               <line layer='Brandschnitte BRS Plan' color='5' linetype='DASHED' start='0,0' end='1,0'/>
               <polyline layer='Brandschnitte BRS Plan' color='3'><vertex at='0,0'/><vertex at='0,1'/></polyline>
               <line color='5' linetype='DASHED' start='0,0' end='1,1'/></block>")
        ' Resaved gives the text an unchanged save produces, so a failed run can be compared byte
        ' for byte.
        Dim before As String = Resaved(file)
        ' FEHLT is a linetype the drawing lacks. The function returns False and the file equals
        ' the unchanged save, so nothing was half applied.
        Assert.False(Run(file, "AcScriptObjects_DRALAZO_LayerChange", "Linetypename=FEHLT"))
        Assert.Equal(before, IO.File.ReadAllText(file))

        ' With no Linetypename given, the layer ends up on Continuous, as asserted below.
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_LayerChange"))
        Dim db As Database = Read(file)
        Dim layer As LayerTableRecord = Record(Of LayerTableRecord)(db, db.LayerTableId, "Brandschnitte BRS Plan")
        Assert.Equal(30, layer.Color.ColorIndex)
        Assert.Equal(Record(Of LinetypeTableRecord)(db, db.LinetypeTableId, "Continuous").ObjectId, layer.LinetypeObjectId)
        ' Both entities on the layer are reset to ByLayer colour (256) and linetype. The line on
        ' another layer keeps colour 5 and DASHED.
        Assert.Equal({"256 ByLayer", "256 ByLayer", "5 DASHED"}, Entities(db).Select(Function(e) e.Color.ColorIndex & " " & e.Linetype))
    End Sub

    <Fact>
    Public Sub LinetypeLoadAddsNewLinetypesAndReloadsExistingOnesByCommand()
        ' The .lin file defines DASHED and HIDDEN, and the drawing already holds HIDDEN with the
        ' pattern A,1,-1.
        Dim lin As String = Path.Combine(NewFolder(), "test.lin")
        IO.File.WriteAllText(lin, ";; two linetypes" & vbCrLf & "*DASHED,Dashed __ __" & vbCrLf & "A,.5,-.25" & vbCrLf & "*HIDDEN,Hidden _ _" & vbCrLf & "A,.25,-.125" & vbCrLf)
        Dim file As String = Write("lin.dwg", "<linetype name='HIDDEN' description='old' pattern='A,1,-1'/>")
        ' FILEDIA is read before the run to check afterwards that the function restores it.
        Dim filedia As Object = Application.GetSystemVariable("FILEDIA")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_LinetypeLoad", "Linetypefile=" & lin))
        ' Only HIDDEN, the linetype already present, is reloaded, through a single -linetype Load
        ' command with the file path and a Yes to redefine.
        Assert.Equal({"-linetype Load HIDDEN" & vbLf & lin & vbLf & "Yes" & vbLf & " "}, Application.DocumentManager.MdiActiveDocument.CommandLog)
        Assert.Equal(filedia, Application.GetSystemVariable("FILEDIA"))
        Dim db As Database = Read(file)
        ' DASHED is added with the file's pattern. The saved HIDDEN keeps A,1,-1, so its reload is
        ' left to the command alone.
        Assert.Equal("A,.5,-.25", Record(Of LinetypeTableRecord)(db, db.LinetypeTableId, "DASHED").Pattern)
        Assert.Equal("A,1,-1", Record(Of LinetypeTableRecord)(db, db.LinetypeTableId, "HIDDEN").Pattern)
    End Sub

    ''' <summary>
    ''' Door reference: {0} is its position and {1} the tag of its one attribute, which holds "alt".
    ''' </summary>
    Private Const Door As String = "<insert block='AR_OT_TEXT_TUER' layer='AROTEINF-B-------5--' position='{0}'><attrib tag='{1}' string='alt'/></insert>"

    <Fact>
    Public Sub TuerZylWritesTheNearestCylinderIntoEachDoorAndLinksThem()
        ' Doors stand at x 0, 10 and 20. The cylinders are Z12 at 1,0 (distance 1), the text Z7 at
        ' 10,1.5 (distance 1.5) and Z9 at 22.5,0 (distance 2.5).
        Dim file As String = Write("tuerzyl.dwg", "<block name='*Model_Space'>" &
            String.Format(Door, "0,0", "SCHLIESSANL_NR") & String.Format(Door, "10,0", "SCHLIESSANL_NR") & String.Format(Door, "20,0", "SCHLIESSANL_NR") &
            "<insert block='ZYL' layer='AROTEINF-B-------5--_ZYL' position='1,0'><attrib tag='ZYLINDERNUMMER' string='Z12'/></insert>
             <text layer='AROTEINF-B-------5--_ZYL' string='Z7' position='10,1.5'/>
             <insert block='ZYL' layer='AROTEINF-B-------5--_ZYL' position='22.5,0'><attrib tag='ZYLINDERNUMMER' string='Z9'/></insert></block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_TuerZyl"))
        ' Two of three doors are assigned: Z9, 2.5 from the third door, is too far, while 1.5 is
        ' close enough.
        Assert.Contains("2 von 3 zugewiesen", Output)
        Dim ms As List(Of Entity) = Entities(Read(file))
        ' The first two doors take Z12 and Z7, and the third keeps "alt".
        Assert.Equal({"Z12", "Z7", "alt"}, ms.OfType(Of BlockReference).Take(3).Select(Function(d) Atts(d)("SCHLIESSANL_NR").TextString))
        ' Used cylinders move to the _Found layer, and the unused Z9 stays. A _Found line from
        ' each door to its cylinder is appended after the existing entities.
        Assert.Equal({"ZYL AROTEINF-B-------5--_ZYL_Found", "Text AROTEINF-B-------5--_ZYL_Found 10,1.5 Z7", "ZYL AROTEINF-B-------5--_ZYL",
                      "Line AROTEINF-B-------5--_ZYL_Found 0,0 1,0", "Line AROTEINF-B-------5--_ZYL_Found 10,0 10,1.5"}, ms.Skip(3).Select(AddressOf Show))
    End Sub

    <Fact>
    Public Sub DeleteFrozenLayersErasesEverythingOnFrozenAndOffLayersAndTheLayers()
        ' F is frozen, O is off, and K is an ordinary layer. Block B, the model space and the
        ' reference's attributes each have parts on F and O.
        Dim file As String = Write("frozen.dwg", "<layer name='F' frozen='true'/><layer name='O' off='true'/>
             <block name='B'><line layer='F' start='0,0' end='1,0'/><line layer='O' start='0,0' end='2,0'/><line layer='K' start='0,0' end='3,0'/></block>
             <block name='*Model_Space'>
               <line layer='F' start='0,0' end='1,0'/><line layer='O' start='0,0' end='2,0'/><line start='0,0' end='3,0'/>
               <insert block='B' layer='K'><attrib tag='A' layer='F' string='f'/><attrib tag='B' layer='O' string='o'/><attrib tag='C' string='k'/></insert></block>")
        Assert.True(Run(file, "AcScriptObjects_DeleteFrozenLayers"))
        Dim db As Database = Read(file)
        ' Layers F and O are erased along with their contents, and 0 and K remain.
        Assert.Equal({"0", "K"}, Names(db, db.LayerTableId))
        Assert.Equal({"Line 0 0,0 3,0", "B K"}, Entities(db).Select(AddressOf Show))
        ' Attributes on F and O are erased from the reference, leaving only C.
        Assert.Equal({"C"}, Atts(Entities(db).OfType(Of BlockReference).Single()).Keys)
        ' Lines on F and O inside block B are erased too, so block definitions are cleaned as well
        ' as the model space.
        Assert.Equal({"Line K 0,0 3,0"}, Entities(db, "B").Select(AddressOf Show))
        ' Layer 0 off, which cannot be erased, keeps its line and stays; a line on a locked layer is left alone.
        file = Write("frozen.dwg", "<layer name='0' off='true'/><layer name='F' frozen='true'/><layer name='L' locked='true'/>
             <block name='*Model_Space'><line layer='L' start='0,0' end='2,0'/><line start='0,0' end='3,0'/><line layer='F' start='0,0' end='1,0'/></block>")
        Assert.True(Run(file, "AcScriptObjects_DeleteFrozenLayers"))
        db = Read(file)
        Assert.Equal({"0", "L"}, Names(db, db.LayerTableId))
        ' The line on locked L stays, layer 0 and its line stay, and F's line and layer are gone.
        Assert.Equal({"Line L 0,0 2,0", "Line 0 0,0 3,0"}, Entities(db).Select(AddressOf Show))
    End Sub

    <Fact>
    Public Sub ExpBlocksByNameExplodesMatchingReferencesOntoDestLayerOrTheirOwnLayers()
        ' TÜR_01 holds a line on A and a text on B. Its reference sits at 10,5, rotated 90° and
        ' scaled 2. FENSTER and a line on locked L stand beside it.
        Dim body As String = "<block name='TÜR_01'><line layer='A' start='0,0' end='1,0'/><text layer='B' string='t' position='1,1'/></block>
             <block name='FENSTER'><line layer='A' start='0,0' end='2,0'/></block>
             <layer name='L' locked='true'/><block name='*Model_Space'><insert block='TÜR_01' position='10,5' rotation='90' scale='2,2,2'/><insert block='FENSTER'/>
             <line layer='L' start='0,0' end='9,0'/></block>"
        Dim file As String = Write("exp.dwg", body)
        ' "tür*" matches TÜR_01 without case, the umlaut included. FENSTER is not exploded.
        Assert.True(Run(file, "AcScriptObjects_ExpBlocksByName", "BlkNameFilter=tür*", "DestLayer=X"))
        Assert.Equal({"FENSTER 0", "Line L 0,0 9,0", "Line X 10,5 10,7", "Text X 8,7 t"}, Entities(Read(file)).Select(AddressOf Show))

        ' The drawing is written again because the first run changed it.
        file = Write("exp.dwg", body)
        Assert.True(Run(file, "AcScriptObjects_ExpBlocksByName", "BlkNameFilter=tür*"))
        ' Without DestLayer each exploded part keeps its own layer, A or B.
        Assert.Equal({"FENSTER 0", "Line L 0,0 9,0", "Line A 10,5 10,7", "Text B 8,7 t"}, Entities(Read(file)).Select(AddressOf Show))
    End Sub

    <Fact>
    Public Sub ExpUnnamedBlocksExplodesOnlyReferencesToAnonymousBlocks()
        Dim file As String = Write("unnamed.dwg", "<block name='*U12'><line layer='A' start='0,0' end='1,0'/></block>
             <block name='NAMED'><line start='0,0' end='3,0'/></block>
             <layer name='L' locked='true'/><block name='*Model_Space'><line layer='L' start='0,0' end='9,0'/><insert block='*U12' position='5,5'/><insert block='NAMED'/></block>")
        Assert.True(Run(file, "AcScriptObjects_ExpUnnamedBlocks"))
        Assert.Equal({"Line L 0,0 9,0", "NAMED 0", "Line A 5,5 6,5"}, Entities(Read(file)).Select(AddressOf Show))
    End Sub

    <Fact>
    Public Sub SelectionFilter_MatchesCadWildcardsAndCommaListsWithoutCase_NothingWhenNoneMatches()
        Dim file As String = Write("select.dwg", "<block name='*Model_Space'>
               <insert block='Tuer_01' layer='A-1'/><insert block='TUER_1X' layer='a-2'/><insert block='Fenster' layer='B'/>
               <text layer='A-1' string='t'/><polyline layer='B'><vertex at='0,0'/><vertex at='1,0'/></polyline></block>")
        ' The selection helpers work on an editor, so the drawing is opened as a document instead
        ' of run through the example.
        Dim ed As Bricscad.EditorInput.Editor = Application.DocumentManager.Open(file).Editor
        Using ta As Transaction = ed.Document.Database.TransactionManager.StartTransaction()
            ' found turns a selection set into short strings inside the open transaction.
            Dim found = Function(ss As Bricscad.EditorInput.SelectionSet) SelectionSet_to_DBObjectCollection(ss, ta).Cast(Of Entity).Select(AddressOf Show)
            ' "#" matches one digit, so Tuer_01 matches and TUER_1X fails on its X.
            Assert.Equal({"Tuer_01 A-1"}, found(getSelectionSet_ByBlockNames(ed, "tuer_##")))
            ' Commas separate patterns and "?" matches any single character. TUER_1? takes TUER_1X
            ' but not Tuer_01, and fenster matches Fenster without case.
            Assert.Equal({"TUER_1X a-2", "Fenster B"}, found(getSelectionSet_ByBlockNames(ed, "TUER_1?,fenster")))
            ' The second argument filters by layer: "a-*" keeps A-1 and a-2 and drops Fenster on
            ' B.
            Assert.Equal({"Tuer_01 A-1", "TUER_1X a-2"}, found(getSelectionSet_ByBlockNames(ed, "*", "a-*")))
            ' Type names match without case, and LWPOLYLINE selects the polyline.
            Assert.Equal({"Text A-1 0,0 t", "Polyline B 0,0 1,0"}, found(getSelectionSet_ByObjectType(ed, "text,LWPOLYLINE")))
            ' A layer name alone selects everything on B, references and polylines alike.
            Assert.Equal({"Fenster B", "Polyline B 0,0 1,0"}, found(getSelectionSet(ed, "b")))
            ' When nothing matches, the helpers return Nothing, not an empty set. Tuer_0? matches
            ' Tuer_01, but that reference lies on A-1.
            Assert.Null(getSelectionSet_ByBlockNames(ed, "Tuer_0?", "B"))
            Assert.Null(getSelectionSet_ByObjectType(ed, "LINE"))
            ' Converting Nothing yields an empty collection, so a failed selection can be passed
            ' on without a check.
            Assert.Empty(found(Nothing))
            ta.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub AttributeLookup_IgnoresCase_AMissingTagReadsEmptyAndFindsNothing()
        ' TuerZyl through the example: mixed-case tags are read and written; a cylinder without a number gives its block name; a door without the tag is skipped.
        Dim file As String = Write("atts.dwg", "<block name='*Model_Space'>" &
            String.Format(Door, "0,0", "Schliessanl_Nr") & String.Format(Door, "10,0", "ANDERES") & String.Format(Door, "20,0", "SCHLIESSANL_NR") &
            "<insert block='ZYL' layer='AROTEINF-B-------5--_ZYL' position='1,0'><attrib tag='zylinderNummer' string='Z3'/></insert>
             <insert block='ZYL_B' layer='AROTEINF-B-------5--_ZYL' position='10,1'/>
             <insert block='ZYL_C' layer='AROTEINF-B-------5--_ZYL' position='20,1'><attrib tag='ANDERES' string='x'/></insert></block>")
        Assert.True(Run(file, "AcScriptObjects_DRALAZO_TuerZyl"))
        ' Three of three doors are reported as assigned, with mixed-case tags on doors and
        ' cylinders.
        Assert.Contains("3 von 3 zugewiesen", Output)
        Dim doc As Document = Application.DocumentManager.Open(file)
        Using ta As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim doors As BlockReference() = Entities(doc.Database).OfType(Of BlockReference).Take(3).ToArray()
            ' The first door's tag Schliessanl_Nr takes Z3. The second door has no such tag and
            ' reads as "". The third gets ZYL_C, the block name of a cylinder without
            ' ZYLINDERNUMMER.
            Assert.Equal({"Z3", "", "ZYL_C"}, doors.Select(Function(d) BlockRefGetAttValue(ta, d.AttributeCollection, "schliessanl_nr")))
            ' A lower-case "anderes" finds the ANDERES attribute, which still holds "alt".
            Assert.Equal("alt", BlockRefGetAttRef(ta, doors(1).AttributeCollection, "anderes").TextString)
            ' For a missing tag BlockRefGetAttRef gives Nothing, while BlockRefGetAttValue gives
            ' "".
            Assert.Null(BlockRefGetAttRef(ta, doors(1).AttributeCollection, "SCHLIESSANL_NR"))
            ta.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub Rollback_AFunctionThatFailsMidwayLeavesTheSavedDrawingUnchanged()
        ' Blk2Polyline: the first reference is turned into a polyline before the second one's block, whose third entity is a text, fails.
        Dim file As String = Write("blk2poly.dwg", BlockWithLine & "<block name='BB'><line start='0,0' end='1,0'/><line start='0,0' end='2,0'/><text string='x'/></block>
             <block name='*Model_Space'><insert block='BA' layer='BRANDABSCHNITTE'/><insert block='BB' layer='BRANDABSCHNITTE'/></block>")
        Dim before As String = Resaved(file)
        ' The run returns False, and the file matches the unchanged save, so the first reference's
        ' polyline was not kept either.
        Assert.False(Run(file, "AcScriptObjects_DRALAZO_Blk2Polyline"))
        Assert.Equal(before, IO.File.ReadAllText(file))
        ' CombinePolys: two polylines are joined before the line on the same layer fails as a polyline.
        file = Write("combine.dwg", "<block name='*Model_Space'>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='5,0'/></polyline>
               <polyline layer='BRANDABSCHNITTE_2014'><vertex at='0,0'/><vertex at='0,3'/></polyline>
               <line layer='BRANDABSCHNITTE_2014' start='9,9' end='9,8'/></block>")
        before = Resaved(file)
        ' The line fails as a polyline after the join, and the saved file shows the join undone.
        Assert.False(Run(file, "AcScriptObjects_DRALAZO_CombinePolys"))
        Assert.Equal(before, IO.File.ReadAllText(file))
    End Sub

    ''' <summary>The drawing as the stand-in saves it unchanged, to compare a saved result with.</summary>
    Private Shared Function Resaved(file As String) As String
        ' The copy goes beside the drawing under a ".before" suffix, so the drawing itself is
        ' untouched.
        Dim copy As String = file & ".before"
        ' The drawing is read and saved again without changes, so both texts being compared come
        ' from the same writer.
        Read(file).SaveAs(copy, DwgVersion.Current)
        Return IO.File.ReadAllText(copy)
    End Function

    Private Shared Function Names(db As Database, tableId As ObjectId) As String()
        Using ta As Transaction = db.TransactionManager.StartTransaction()
            ' The names come in table order, since the tests compare ordered arrays.
            Dim result As String() = DirectCast(ta.GetObject(tableId, OpenMode.ForRead), SymbolTable).Select(Function(id) DirectCast(ta.GetObject(id, OpenMode.ForRead), SymbolTableRecord).Name).ToArray()
            ta.Commit()
            Return result
        End Using
    End Function

    Private Shared Function BlockNames(file As String) As String()
        Dim db As Database = Read(file)
        Return Names(db, db.BlockTableId)
    End Function

    ''' <summary>Block name and HID of each model-space reference.</summary>
    Private Shared Function HidValues(file As String) As String()
        ' Atts is keyed by tag, so a reference without an HID attribute makes the indexer throw.
        Return Entities(Read(file)).OfType(Of BlockReference).Select(Function(br) br.Name & " " & Atts(br)("HID").TextString).ToArray()
    End Function

    ''' <summary>An entity in short: a reference by block name and layer, others by type, layer and points.</summary>
    Private Shared Function Show(e As Entity) As String
        ' Anything that is not a reference, line or text falls through to the Polyline cast, which
        ' throws for other types.
        If TypeOf e Is BlockReference Then Return DirectCast(e, BlockReference).Name & " " & e.Layer
        If TypeOf e Is Line Then Return "Line " & e.Layer & " " & XY(DirectCast(e, Line).StartPoint) & " " & XY(DirectCast(e, Line).EndPoint)
        If TypeOf e Is DBText Then Return "Text " & e.Layer & " " & XY(DirectCast(e, DBText).Position) & " " & DirectCast(e, DBText).TextString
        Dim pl As Polyline = DirectCast(e, Polyline)
        Return "Polyline " & e.Layer & String.Concat(Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) " " & XY(pl.GetPoint3dAt(i))))
    End Function

    Private Shared Function XY(p As Point3d) As String
        ' Rounding to 6 places hides floating-point noise from rotation and scaling, so
        ' 9.9999999999 prints as 10. Adding 0 turns -0 into 0, and the invariant culture keeps "."
        ' from clashing with the "," separator.
        Return String.Format(CultureInfo.InvariantCulture, "{0},{1}", Math.Round(p.X, 6) + 0, Math.Round(p.Y, 6) + 0)
    End Function

End Class
