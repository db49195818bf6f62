' Two commands built on CBoxBase expose their settings as property-grid properties and do their
' work in executeFunction, each under a document lock and a transaction, returning True on success
' and False when an exception is caught. The flatten command scans model space on a set of layers:
' it rebuilds polylines as new polylines in the current UCS plane, erasing the originals, and it
' re-inserts block references at Z 0 with their attribute texts. It then moves each source block
' to a layer with the name suffix, or erases it. The stacking command attaches every matching DWG
' below a folder as an external reference and raises each one along Z by the stacking distance.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.AcadVersionSpecific

#Region "--==AcScriptObjects==--"



''' <summary>
''' Flattens polylines and block references found on the configured layers of model space.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_CAFMDIV_TORTERIOFlatten_TORTERIO
Inherits CBoxBase

''' <summary>
''' Semicolon-separated list of layer names; empty entries are ignored when the list is split.
''' </summary>
Dim pLayernames As String= "B_HB_RA_NGFL_G;B_HB_RA_EINF_B;B_HB_OF_EINF_B;B_HB_OF_OEFF_F;B_HB_OT_EINF_B;B_HB_OT_OEFF_F;B_HB_RA_IDGE_G;B_HB_RA_IDGE_B"
''' <summary>
''' Reads and writes the layer list held in pLayernames, despite the property name.
''' </summary>
<System.ComponentModel.Browsable(True)> _
<System.ComponentModel.DisplayName("Layer")> _
<System.ComponentModel.Description("Layer welche verarbeitet werden sollen")> _
<System.ComponentModel.Category("Function-Details")> _
Public Property SegmentTolerance() As String
    Get
        Return pLayernames
    End Get
    Set(ByVal value As String)
        pLayernames = value
    End Set
End Property

''' <summary>
''' Appended to a block's layer name to form the layer that receives the source block, e.g.
''' B_HB_RA_EINF_B becomes B_HB_RA_EINF_B_ORI.
''' </summary>
Dim pBlkLaySuffix As String="_ORI"

''' <summary>
''' When True, the source block reference is erased after its copy is made; otherwise it only moves
''' to the suffixed layer.
''' </summary>
Dim pDelOldElements As Boolean=False

<System.ComponentModel.Browsable(True)> _
<System.ComponentModel.DisplayName("Delete old elements")> _
<System.ComponentModel.Description("Sollen alte Elemente gelöscht werden?")> _
<System.ComponentModel.Category("Function-Details")> _
Public Property DelOldElements() As Boolean
    Get
        Return pDelOldElements
    End Get
    Set(ByVal value As Boolean)
        pDelOldElements = value
    End Set
End Property

''' <summary>
''' When True, position, rotation, height, width factor and layer of each attribute are copied as
''' well as its text.
''' </summary>
Dim pCopyAttributeposition As Boolean=False

<System.ComponentModel.Browsable(True)> _
<System.ComponentModel.DisplayName("Copy Attributeproperties")> _
<System.ComponentModel.Description("Sollen Attributseigenschaften übernommen werden?")> _
<System.ComponentModel.Category("Function-Details")> _
Public Property CopyAttributeposition() As Boolean
    Get
        Return pCopyAttributeposition
    End Get
    Set(ByVal value As Boolean)
        pCopyAttributeposition = value
    End Set
End Property


Overrides ReadOnly Property DateFunctionIntroduction() As String
    Get
        Return "2015-12-12"
    End Get
End Property
Overrides ReadOnly Property DateFunctionLastUpdate() As String
    Get
        Return "2019-01-23"
    End Get
End Property
Overrides ReadOnly Property AcScriptItemName() As String
    Get
        Return "TORTERIO Flatten"
    End Get
End Property
Overrides ReadOnly Property AcScriptItemDescription() As String
    Get
        Return AcScriptItemGroupName & ": " & vbNewLine & "Polys kommen in die XY Ebene, Blöcke bekommen ein Abbild in XY ebene"
    End Get
End Property
Overrides ReadOnly Property AcScriptItemGroupName() As String
    Get
        Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CAFMDIV(CBoxBase.LanguageCodeAsInt)
    End Get
End Property
Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
    Get
        Return True
    End Get
End Property
Overrides ReadOnly Property ModuleLimitedToCompanies() As String
    Get
        Return "TORTERIO_*;TORLATIA;PLANQUADRAT;DALLELIA_SALZBURG;ZALSAVEX"
    End Get
End Property
''' <summary>
''' Nothing inside the Try can throw, so this returns True.
''' </summary>
Public Overrides Function initAssembly(Path As String) As Boolean
    Dim pRetBool As Boolean = False
    Try
        pRetBool=True
    Catch ex As Exception

    End Try
    Return pRetBool
End Function
''' <summary>
''' Collects matches in one pass over model space, then processes blocks and appends new polylines
''' afterwards, so the scan sees only entities that existed before it began.
''' </summary>
Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

    Dim AcadTrans As Transaction
    AcadTrans=Nothing
    Dim Lock As DocumentLock
    Lock=Nothing

    Try

        ' The document is locked before the transaction starts and is released on both the success
        ' and the failure path.
        Lock = AcadDoc.LockDocument()
        AcadTrans=AcadDoc.Database.TransactionManager.StartTransaction
        Dim ms As BlockTableRecord
        ms=getModelSpace(AcadTrans, AcadDoc.Database, OpenMode.ForWrite)

        Dim mLayNames As System.Collections.Specialized.StringDictionary
        ' StringDictionary keys are compared without regard to case, so layer lookups ignore case.
        mLayNames = New System.Collections.Specialized.StringDictionary
        Dim strarr() As String
        strarr = pLayernames.Split(";"c)
        For Each s As String In strarr
            If s <> String.Empty Then
                ' Add throws on a key that is already present, so a repeated name such as A;B;A is
                ' stored once.
                If mLayNames.ContainsKey(s) = False Then
                    mLayNames.Add(s, s)
                End If
            End If
        Next

        Dim PolysToAdd As DBObjectCollection
        Dim BlocksToAdd As DBObjectCollection
        PolysToAdd= New DBObjectCollection()
        BlocksToAdd = New DBObjectCollection()

        For Each ObjId As ObjectId In ms

            Dim ent As Entity
            ' Opened for write because matching polylines are erased here and matching block
            ' references are changed later.
            ent = AcadTrans.GetObject(ObjId, OpenMode.ForWrite)

            ' A layer matches by exact name from the list, or by the whole list string taken as a
            ' Like pattern; setting the list to B_HB_* thus matches every layer starting with
            ' b_hb_ through the pattern branch.
            If (ent.Layer.ToLower Like pLayernames.ToLower) OrElse mLayNames.ContainsKey(ent.Layer) Then
                If TypeOf ent Is Polyline Then

                    Dim mPoly As Polyline
                    mPoly=CType(ent, Polyline)
                    Dim newPoly As Polyline
                    newPoly = New Polyline()
                    Dim pts As Point3dCollection
                    ' The helper supplies the point sequence; only the X and Y of each point are
                    ' kept.
                    pts = CurveToPoints_SegArcsOnly(mPoly, 0.05)
                    For j As Integer = 0 To pts.Count - 1

                        Dim pt3d As Point3d
                        pt3d = pts(j)
                        ' Bulge 0 and widths 0 join every pair of vertices with a plain straight
                        ' segment.
                        newPoly.AddVertexAt(j, New Point2d(pt3d.X, pt3d.Y), 0, 0, 0)
                    Next
                    newPoly.LayerId=mPoly.LayerId
                    ' The polyline is built in the XY plane and then moved by the current UCS
                    ' matrix, so it lies in the UCS plane.
                    newPoly.TransformBy(AcadDoc.Editor.CurrentUserCoordinateSystem)
                    newPoly.Closed=mPoly.Closed
                    PolysToAdd.Add(newPoly)
                    ' The erase happens inside the transaction, so it is undone if anything later
                    ' throws before Commit.
                    mPoly.Erase()

                End If

                If TypeOf ent Is BlockReference Then

                    ' Block references are only queued here; inserting copies while model space is
                    ' being enumerated would change the collection being walked.
                    BlocksToAdd.Add(ent)

                End If
            End If

        Next

        'Blöcke kopieren, löschen und entsprechende Polys einfügen

        For Each mBlk As BlockReference In BlocksToAdd

            Dim idnewBlk As ObjectId
            ' The copy sits at the source X and Y with Z 0 and the same scale factors and
            ' rotation, so its attributes are placed by the rotated block.
            idnewBlk = BlockRefInsert(AcadTrans, AcadDoc, Nothing, mBlk.Name, New Point3d(mBlk.Position.X, mBlk.Position.Y, 0), mBlk.LayerId, mBlk.ScaleFactors, mBlk.Rotation, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            ' If the insert gives no valid id, the source block keeps its layer and is not erased.
            If idnewBlk.IsValid Then
                Dim newBlk As BlockReference = AcadTrans.GetObject(idnewBlk, OpenMode.ForWrite)
                newBlk.Rotation=mBlk.Rotation

                ' Attributes are matched by tag, so a source tag missing on the copy only affects
                ' that tag.
                For Each att As ObjectId In mBlk.AttributeCollection

                    ' The text of each attribute of the source block goes to the attribute with
                    ' the same tag on the copy.
                    Dim oldAtt As AttributeReference = AcadTrans.GetObject(att, OpenMode.ForWrite)

                    BlockRefSetAttValue(AcadTrans, newBlk.AttributeCollection, oldAtt.Tag, oldAtt.TextString, False, False)

                    If pCopyAttributeposition Then

                        ' Looks up the copy's attribute with the same tag; a Nothing result skips
                        ' the property copy.
                        Dim newAtt As AttributeReference = BlockRefGetAttRef(AcadTrans, newBlk.AttributeCollection, oldAtt.Tag, OpenMode.ForWrite)
                        If newAtt IsNot Nothing Then
                            newAtt.Position=oldAtt.Position
                            newAtt.Rotation=oldAtt.Rotation
                            newAtt.Height=oldAtt.Height
                            newAtt.WidthFactor=oldAtt.WidthFactor
                            newAtt.Layer=oldAtt.Layer
                        End If
                    End If
                Next

                ' The suffixed layer is created from the source layer id before the block is moved
                ' onto it.
                Dim targetLay As String = mBlk.Layer & pBlkLaySuffix
                createLayerCopy(AcadTrans, AcadDoc.Database, targetLay, mBlk.LayerId, False)
                mBlk.Layer=targetLay
                If pDelOldElements Then
                    mBlk.Erase()
                End If
            End If
        Next

        ' New polylines join model space only now, after the scan loop has finished.
        For Each ent2 As Entity In PolysToAdd
            ms.AppendEntity(ent2)
            AcadTrans.AddNewlyCreatedDBObject(ent2, True)
        Next


        ' All erases, inserts and layer moves become permanent together at this commit.
        AcadTrans.Commit

        Lock.Dispose

        Return True
    Catch

        ' Disposing without Commit discards every change made in this run.
        AcadTrans.Dispose

        If Lock IsNot Nothing Then
            Lock.Dispose
        End If
        Return False
    End Try
End Function






''' <summary>
''' Creates the layer B_HB_AL_UEBE_B and then makes each paper-space layout current in turn; any
''' exception is swallowed.
''' </summary>
Private Sub Gen2D(ByVal AcadDoc As Bricscad.ApplicationServices.Document)
    Dim AcadTrans As Transaction
    AcadTrans=Nothing
    Dim Lock As DocumentLock
    Lock=Nothing
    Dim LayoutName As String = ""
    Try
        AcadTrans=AcadDoc.Database.TransactionManager.StartTransaction
        Lock = AcadDoc.LockDocument()
        Dim ms As BlockTableRecord
        ms=getModelSpace(AcadTrans, AcadDoc.Database, OpenMode.ForWrite)
        Dim lm As LayoutManager
        lm=LayoutManager.Current

        Dim LayoutDict As DBDictionary
        LayoutDict=AcadTrans.GetObject(AcadDoc.Database.LayoutDictionaryId, OpenMode.ForWrite)
        Dim NewViewPort As Boolean=False
        Dim idTmp As ObjectId
        idTmp = TORTERIOAcTools.createLayer(AcadTrans, AcadDoc.Database, "B_HB_AL_UEBE_B", 7, -1, 0, "", False, True, 0)
        For Each Layout As DBDictionaryEntry In LayoutDict
            Dim LayoutName_1 As String
            LayoutName_1=Layout.Key

            ' The model layout is skipped by a case-insensitive name comparison.
            If LayoutName_1.ToLower <> "model" Then
                lm.CurrentLayout=LayoutName_1
            End If
        Next

    Catch
    End Try



End Sub
End Class



''' <summary>
''' Attaches DWG files from a folder tree as external references stacked along Z.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_XRefStapel
    Inherits CBoxBase

    ''' <summary>
    ''' Root folder searched recursively; an empty value makes Directory.GetFiles throw, so
    ''' executeFunction returns False.
    ''' </summary>
    Dim pSearchPath As String=""
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Suchpfad")> _
    <System.ComponentModel.Description("Pfad aus dem die XRefs eingefügt werden")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property SearchPath() As String
        Get
            Return pSearchPath
        End Get
        Set(ByVal value As String)
            pSearchPath=value
        End Set
    End Property

    ''' <summary>
    ''' Z spacing between successive inserted references, returned by the StapelDist property.
    ''' </summary>
    Dim pStapelDist As Double=60
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Ziellayer")> _
    <System.ComponentModel.Description("Layer auf dem die XRefs eingefügt werden")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property DestLayer() As String
        Get
            Return pDestLayer
        End Get
        Set(ByVal value As String)
            pDestLayer=value
        End Set
    End Property

    ''' <summary>
    ''' Layer that receives each inserted reference; it is created by insertXRef.
    ''' </summary>
    Dim pDestLayer As String="XREF"
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Suchfilter")> _
    <System.ComponentModel.Description("Filter, welche Dateien verwendet werden")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property SearchFilter() As String
        Get
            Return pSearchFilter
        End Get
        Set(ByVal value As String)
            pSearchFilter=value
        End Set
    End Property

    ''' <summary>
    ''' Like pattern tested against each lowercased file name; the default * accepts every DWG file.
    ''' </summary>
    Dim pSearchFilter As String="*"
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Stapelabstand")> _
    <System.ComponentModel.Description("Abstand mit dem die XRefs gestapelt werden")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property StapelDist() As Double
        Get
            Return pStapelDist
        End Get
        Set(ByVal value As Double)
            pStapelDist=value
        End Set
    End Property

    ''' <summary>
    ''' Layer name compared case-insensitively and exactly, not as a pattern, when extents are
    ''' collected in GetGeschExtsFromFile.
    ''' </summary>
    Dim pGeschPolyLayer As String="*"
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Geschoßpolylayer")> _
    <System.ComponentModel.Description("Layer mit Geschoßpolys(zum beschneiden der XREF)")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property GeschPolyLayer() As String
        Get
            Return pGeschPolyLayer
        End Get
        Set(ByVal value As String)
            pGeschPolyLayer=value
        End Set
    End Property
    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "TORTERIO XRef Stapel"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String

        Get
            Return AcScriptItemGroupName & ": " & vbNewLine & "XRefs aus einem Verzeichnis werden übereinander gestapelt"
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CAFMDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "*"
        End Get
    End Property
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim pRetBool As Boolean = False
        Try
            pRetBool=True
        Catch ex As Exception

        End Try
        Return pRetBool
    End Function
    ''' <summary>
    ''' Walks the folder, inserts each accepted file through insertXRef and reports each file as
    ''' inserted or skipped on the command line.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

        Dim AcadTrans As Transaction
        AcadTrans=Nothing
        Dim Lock As DocumentLock
        Lock=Nothing
        Dim ccDoc As BricscadApp.AcadDocument = Nothing
        Try

            ' The COM document is needed to send FILEDIA commands as typed input.
            ccDoc = getAcadDocCOM(AcadDoc, False)
            Lock = AcadDoc.LockDocument()
            ' File dialogs are turned off while references are attached. The later command,
            ' or the error handler, sets FILEDIA to 1.
            ccDoc.SendCommand("filedia" & vbCr & "0" & vbCr)

            Dim count As Integer = 0
            Dim notWritableFiles As System.Collections.Specialized.StringCollection
            notWritableFiles = New Collections.Specialized.StringCollection
            Dim files() As String
            ' Only files with the dwg extension are listed, from the folder and all of its
            ' subfolders.
            files = System.IO.Directory.GetFiles(pSearchPath, "*.dwg", IO.SearchOption.AllDirectories)
            For Each f As String In files
                Dim p As String
                p=System.IO.Path.GetFileName(f)
                ' Both sides are lowercased, so the filter ignores case.
                If p.ToLower Like pSearchFilter.ToLower Then

                    ' Z is count times the distance, and count rises only on success; with
                    ' distance 60 the third inserted file sits at Z 120 even if files were skipped
                    ' in between.
                    If insertXRef(Nothing, AcadDoc, f, New Point3d(0, 0, count * StapelDist), pDestLayer) Then
                        AcadDoc.Editor.WriteMessage("Datei eingefügt: " & f)
                        count+=1
                    Else
                        AcadDoc.Editor.WriteMessage("Datei ausgelassen: " & f)
                    End If

                End If
            Next
            ccDoc.SendCommand("filedia" & vbCr & "1" & vbCr)
            Lock.Dispose

            Return True

        Catch

            ' ccDoc is Nothing only when the COM lookup itself failed, in which case FILEDIA was
            ' never changed.
            If ccDoc IsNot Nothing Then
                ccDoc.SendCommand("filedia" & vbCr & "1" & vbCr)
            End If
            If Lock IsNot Nothing Then
                Lock.Dispose
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when the reference is attached and committed, and False when the file cannot be
    ''' opened for writing, cannot be read, or any step throws.
    ''' </summary>
    Private Function insertXRef(AcadApp As Bricscad.ApplicationServices.Application, acaddoc As Bricscad.ApplicationServices.Document,
                                filename As String, pos As Point3d, XRefLayer As String) As Boolean

        Dim AcadTrans As Transaction
        AcadTrans=Nothing
        Try

            ' Fügt XREF ein

            Dim fileOK As Boolean=True

            ' Opening for write and closing at once tests whether the file is writable; a locked
            ' or read-only file is skipped.
            Try
                Dim file As IO.Stream = System.IO.File.OpenWrite(filename)
                file.Close()
            Catch ex As Exception
                fileOK=False

            End Try

            If fileOK Then
                Dim InExt As Extents3d
                ' Reading the file here makes an unreadable drawing throw into the outer Catch, so
                ' it is skipped before any change is made to the current drawing.
                InExt=GetGeschExtsFromFile(AcadApp, filename)

                AcadTrans=acaddoc.Database.TransactionManager.StartTransaction
                CBoxToolsCAD.createLayer(AcadTrans, acaddoc.Database, XRefLayer, False)
                Dim msp As BlockTableRecord
                msp=getModelSpace(AcadTrans, acaddoc.Database, OpenMode.ForWrite)

                Dim xRefObjId As ObjectId
                ' The file name without extension becomes the block name of the attached
                ' reference.
                xRefObjId = acaddoc.Database.AttachXref(filename, IO.Path.GetFileNameWithoutExtension(filename))
                ' The reference is placed at pos with default scale and rotation.
                Dim xRefRef As New BlockReference(pos, xRefObjId)
                xRefRef.Layer=XRefLayer

                msp.AppendEntity(xRefRef)
                AcadTrans.AddNewlyCreatedDBObject(xRefRef, True)

                Const boundXRef As Boolean=False

                If boundXRef Then

                    Dim polyWidth As Double
                    polyWidth = InExt.MaxPoint.X-InExt.MinPoint.X
                    Dim polyHeight As Double
                    polyHeight = InExt.MaxPoint.Y-InExt.MinPoint.Y
                    Dim clipMargin As Double
                    clipMargin = ((polyWidth+polyHeight)/2)*0.1
                    Dim pt2dCol As Point2dCollection
                    pt2dCol = New Point2dCollection()
                    pt2dCol.Add(New Point2d(InExt.MinPoint.X-clipMargin, InExt.MinPoint.Y-clipMargin))
                    pt2dCol.Add(New Point2d(InExt.MaxPoint.X+clipMargin, InExt.MaxPoint.Y+clipMargin))


                    Dim spatialFilterDef As New Teigha.DatabaseServices.Filters.SpatialFilterDefinition(pt2dCol, Vector3d.ZAxis, 0, 0, 0, True)
                    Dim spatialFilter As New Teigha.DatabaseServices.Filters.SpatialFilter()
                    spatialFilter.Definition=spatialFilterDef

                    If xRefRef.ExtensionDictionary=ObjectId.Null Then
                        xRefRef.CreateExtensionDictionary()
                    End If

                    Dim ed As DBDictionary
                    ed=AcadTrans.GetObject(xRefRef.ExtensionDictionary, OpenMode.ForWrite)

                    If ed.Contains("ACAD_FILTER") = True Then
                        Dim filterDict As DBDictionary
                        filterDict=AcadTrans.GetObject(ed.GetAt("ACAD_FILTER"), OpenMode.ForWrite)

                        If filterDict.Contains("SPATIAL") = True Then
                            filterDict.Remove("SPATIAL")
                        End If

                        filterDict.SetAt("SPATIAL", spatialFilter)

                    Else
                        Dim newFilterDict As New DBDictionary()
                        ed.SetAt("ACAD_FILTER", newFilterDict)
                        AcadTrans.AddNewlyCreatedDBObject(newFilterDict, True)
                        newFilterDict.SetAt("SPATIAL", spatialFilter)

                    End If

                    AcadTrans.AddNewlyCreatedDBObject(spatialFilter, True)

                End If

                ' Commit makes the new block reference and layer part of the drawing.
                AcadTrans.Commit()

                Return True
            End If
        Catch
            ' AcadTrans is still Nothing when the failure happened before the transaction started.
            If AcadTrans IsNot Nothing Then
                AcadTrans.Dispose
            End If

            Return False
        End Try

        ' Reached only when the write test failed; Nothing converts to False for a Boolean result.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the combined extents of polylines on the GeschPolyLayer layer in the file's model
    ''' space, or a default Extents3d when none match or reading fails after the file was opened.
    ''' </summary>
    Private Function GetGeschExtsFromFile(acadapp As Bricscad.ApplicationServices.Application, filename As String) As Extents3d

        Dim tmpDB As Database
        ' A side database with no default drawing content, used only to read the file.
        tmpDB = New Database(False, True)
        Try
            tmpDB.ReadDwgFile(filename, IO.FileShare.None, True, "")
        Catch
            ' An unreadable file still throws to the caller, once the database is released.
            tmpDB.Dispose
            Throw
        End Try

        Dim AcadTrans As Transaction
        AcadTrans=Nothing
        Try
            AcadTrans=tmpDB.TransactionManager.StartTransaction
            Dim msp As BlockTableRecord
            msp=getModelSpace(AcadTrans, tmpDB, OpenMode.ForRead)
            Dim xExtents As Extents3d
            xExtents = New Extents3d()
            Dim isSet As Boolean=False

            For Each BTrecObjId As Global.Teigha.DatabaseServices.ObjectId In msp
                Dim ent As Global.Teigha.DatabaseServices.Entity
                ent=AcadTrans.GetObject(BTrecObjId, Global.Teigha.DatabaseServices.OpenMode.ForRead)
                If TypeOf ent Is Polyline Then
                    If ent.Layer.ToLower=pGeschPolyLayer.ToLower Then
                        ' The first match replaces the starting value instead of being merged with
                        ' it, so the empty Extents3d never enters the union.
                        If isSet Then
                            xExtents.AddExtents(ent.GeometricExtents)
                        Else
                            xExtents=ent.GeometricExtents
                            isSet=True
                        End If
                    End If
                End If
            Next

            AcadTrans.Dispose

            ' CloseInput releases the DWG file before the database is disposed.
            tmpDB.CloseInput(True)
            tmpDB.Dispose
            tmpDB=Nothing
            Return xExtents
        Catch ex As Exception
            ' Errors after reading are not rethrown; the function falls through and returns a
            ' default Extents3d.
            If AcadTrans IsNot Nothing Then
                AcadTrans.Dispose
            End If
            tmpDB.CloseInput(True)

            tmpDB.Dispose
            tmpDB=Nothing
        End Try
    End Function

End Class
#End Region
