
' Three script items for a Bricscad drawing, each built on CBoxBase, which supplies their name,
' description, group, enabled flag and company filter and calls executeFunction with the active
' document. The first finds lightweight polylines on layers matching a pattern and inserts a block
' at a point derived from each polyline's vertices. It then blanks the block's attributes and
' writes the drawing name into one of them. The second rebuilds an ID attribute on blocks from
' three other attributes. The third turns the current UCS orientation into two angles and sends
' command-line input that rotates all objects by them. It saves layer freeze and on/off states
' before that input and restores them afterwards.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Imports Teigha.DatabaseServices
Imports Teigha.BoundaryRepresentation
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports CBoxToolsCAD.CBoxConstants

''' <summary>
''' Places one block per polyline. The four fields below hold the settings and are exposed as text
''' properties for a property grid at the end of the class.
''' </summary>
<Serializable()> Public Class AcScriptObjects_BlkByPoly
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' Layer pattern ending in an asterisk, handed to the selection helper as the layer filter for
    ''' the polyline search.
    ''' </summary>
    Private pSearchLayer As String = "ARRARAID-G-----B-F--*"
    ''' <summary>
    ''' Drawing file handed to BlockRefInsert as the block to insert.
    ''' </summary>
    Private pDestBlkName As String = "\\nas-01.example\scanshare\DALLELIA_NOE\AR_RA_RAUMBLOCK.dwg"
    Private pDestBlkLayer As String = "ARTREINF-B-----B-F--"
    ''' <summary>
    ''' Uniform factor used for X, Y and Z of each inserted block, set through DestblockSkale.
    ''' </summary>
    Private pDestBlkScale As Double = 1.0

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "Block zu Polilinie setzen%INTERN%"
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                    "AcadWeldeza-Setzt einen Block ins Zentrum einer Poly"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxGroupName_ISHWELDEZA(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    ''' <summary>
    ''' No setup is needed; the Try holds nothing that can throw, so True is returned.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim retVal As Boolean = False
        Try

            retVal = True
        Catch ex As Exception
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Runs the whole placement in one transaction. Polylines are selected, the target layer and
    ''' model space are fetched once, then each polyline gets its own block. Returns False only when
    ''' something outside the per-polyline Try fails.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim retVal As Boolean = True

        Dim acTransaction As Transaction = Nothing
        Dim acDocLock As DocumentLock = Nothing

        Try
            acTransaction = AcadDoc.Database.TransactionManager.StartTransaction
            ' The lock is held alongside the transaction and both are released in Finally; if
            ' Commit is never reached, disposing the transaction drops every block inserted so
            ' far.
            acDocLock = AcadDoc.LockDocument

            Dim acEditor As Editor = AcadDoc.Editor

            Dim SelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(acEditor, "LWPOLYLINE", pSearchLayer, True)
            ' Turns the selection into database objects opened in this transaction, so the loop
            ' below can cast and read them directly.
            Dim acColl As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(SelSet, acTransaction)

            ' Layer and model space are resolved before the loop, so every block lands on the same
            ' layer in the same space.
            Dim acLayer As ObjectId = CBoxToolsCAD.createLayer(acTransaction, AcadDoc.Database, pDestBlkLayer)
            Dim acBlkTblRec As BlockTableRecord = TORTERIOAcTools.getModelSpace(acTransaction, AcadDoc.Database)

            For Each line As Polyline In acColl
                ' Each polyline has its own Try: an error on one is swallowed and the loop moves
                ' on, so the blocks placed for the other polylines are still committed.
                Try

                    ' Die Punktereihenfolge einfach übernehmen 

                    Dim points As Point3dCollection = New Point3dCollection
                    ' Vertices are copied in stored order; for a polyline with 4 vertices idx runs
                    ' 0 to 3.
                    For idx As Integer = 0 To line.NumberOfVertices - 1
                        points.Add(line.GetPoint3dAt(idx))
                    Next


                    ' The insertion point is whatever mmath.getMidPoint derives from the full
                    ' vertex list, not just from the end points.
                    Dim insPoint As Point3d = mmath.getMidPoint(points)

                    Dim acNewBlkRefID As ObjectId = TORTERIOAcTools.BlockRefInsert(acTransaction, acBlkTblRec, pDestBlkName, insPoint, acLayer, New Scale3d(pDestBlkScale, pDestBlkScale, pDestBlkScale), 0.0)
                    ' The new reference is reopened for write because its attributes are changed
                    ' next.
                    Dim acNewBlkRef As BlockReference = acTransaction.GetObject(acNewBlkRefID, Teigha.DatabaseServices.OpenMode.ForWrite)

                    ' Every attribute is blanked first, so default text from the block definition
                    ' does not survive; afterwards only the attribute written below gets text.
                    For Each attID As ObjectId In acNewBlkRef.AttributeCollection
                        Dim acAttRef As AttributeReference = acTransaction.GetObject(attID, Teigha.DatabaseServices.OpenMode.ForWrite)
                        acAttRef.TextString = ""
                    Next

                    ' The document name goes into ZUSATZINFORMATION_1, tying each block to the
                    ' drawing it was placed in.
                    TORTERIOAcTools.BlockRefSetAttValue(acTransaction, acNewBlkRef.AttributeCollection, "ZUSATZINFORMATION_1", AcadDoc.Name)

                Catch ex As Exception
                End Try
            Next

            ' One commit covers all polylines; reaching here sets True even if some polylines were
            ' skipped by their own Try.
            acTransaction.Commit()
            retVal = True
      
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error", ex)
            retVal = False
        Finally
            ' Both checks allow for StartTransaction or LockDocument having thrown before the
            ' variable was assigned.
            If Not acTransaction Is Nothing Then acTransaction.Dispose()
            If Not acDocLock Is Nothing Then acDocLock.Dispose()

        End Try

        Return retVal

    End Function


    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Polylinienlayer"),
    System.ComponentModel.Description("Layer auf welchem nach Polylinien gesucht wird"),
    System.ComponentModel.Category("Function-Details")>
    Public Property Searchlayer() As String
        Get
            Return Me.pSearchLayer
        End Get
        Set(ByVal value As String)
            Me.pSearchLayer = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Blockname"),
    System.ComponentModel.Description("Block, der eingefügt wird"),
    System.ComponentModel.Category("Function-Details")>
    Public Property Destblockname() As String
        Get
            Return Me.pDestBlkName
        End Get
        Set(ByVal value As String)
            Me.pDestBlkName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DisplayName("Blocklayer"),
    System.ComponentModel.Description("Layer, auf dem der Block eingefügt wird"),
    System.ComponentModel.Category("Function-Details")>
    Public Property DestblockLayer() As String
        Get
            Return Me.pDestBlkLayer
        End Get
        Set(ByVal value As String)
            Me.pDestBlkLayer = value
        End Set
    End Property


    <System.ComponentModel.Browsable(True),
   System.ComponentModel.DisplayName("Blockskalierung"),
   System.ComponentModel.Description("Skalierung des eingefügten blocks"),
   System.ComponentModel.Category("Function-Details")>
    Public Property DestblockSkale() As String
        Get
            Return Me.pDestBlkScale.ToString
        End Get
        Set(ByVal value As String)
            ' A decimal comma is read as a period, since Val reads only a period and stops at the
            ' first character it cannot read. "0.5" and "0,5" give 0.5, and plain text gives 0.
            Me.pDestBlkScale = Val(Replace(value, ",", "."))
        End Set
    End Property


End Class



''' <summary>
''' Rebuilds the ID attribute of every selected GN_HMap block from its KGNR, GNR and GNR2
''' attributes.
''' </summary>
<Serializable()> Public Class AcScriptObjects_DKMIDGen

    Inherits TORTERIO.CBox.CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "ID aus DKM%INTERN%"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                    "Generiert RKV ID aus DKM Blöcken"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxGroupName_ISHWELDEZA(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim retVal As Boolean = False
        Try

            retVal = True
        Catch ex As Exception
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Works in one transaction with no per-block Try. Any exception, such as a selected object
    ''' that is not a block reference, ends the loop, and the transaction is disposed uncommitted,
    ''' so no ID from that run is kept.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim retVal As Boolean = True

        Dim acTransaction As Transaction = Nothing
        Dim acDocLock As DocumentLock = Nothing

        Try
            acTransaction = AcadDoc.Database.TransactionManager.StartTransaction
            acDocLock = AcadDoc.LockDocument

            Dim acEditor As Editor = AcadDoc.Editor

            Dim SelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(acEditor, "GN_HMap")
            Dim acColl As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(SelSet, acTransaction)

            For Each obj As DBObject In acColl

                Dim acBlkRef As BlockReference = CType(obj, BlockReference)
                Dim KGNR As String = TORTERIOAcTools.BlockRefGetAttValue(acTransaction, acBlkRef.AttributeCollection, "KGNR")
                Dim GNR As String = TORTERIOAcTools.BlockRefGetAttValue(acTransaction, acBlkRef.AttributeCollection, "GNR")
                Dim GNR2 As String = TORTERIOAcTools.BlockRefGetAttValue(acTransaction, acBlkRef.AttributeCollection, "GNR2")

                ' KGNR is left-padded with zeros to six characters and cut to its last six: KGNR
                ' "4521", GNR "12", GNR2 "3" give "004521-12-3", while KGNR "1234567" keeps only
                ' "234567".
                Dim GNR_ID As String = Microsoft.VisualBasic.Right("000000" & KGNR, 6) & "-" & GNR & "-" & GNR2
              
                ' Existing ID text is overwritten each run, so running again after changing the
                ' source attributes refreshes it.
                TORTERIOAcTools.BlockRefSetAttValue(acTransaction, acBlkRef.AttributeCollection, "ID", GNR_ID)

            Next

            acTransaction.Commit()
            retVal = True

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error", ex)
            retVal = False
        Finally
            If Not acTransaction Is Nothing Then acTransaction.Dispose()
            If Not acDocLock Is Nothing Then acDocLock.Dispose()
        End Try

        Return retVal

    End Function


End Class


''' <summary>
''' Lays the drawing into the XY plane by rotating all objects. The two dictionaries carry layer
''' states from LayerStat_Save to LayerStat_Restore, so Save must run first within the same call.
''' </summary>
<Serializable()> Public Class AcScriptObjects_3DSim_Legen
    Inherits TORTERIO.CBox.CBoxBase

    Private pLayernames As String = "B_126A"

    ''' <summary>
    ''' Keyed by layer name; StringDictionary compares keys without regard to case.
    ''' </summary>
    Private layersOff As New Specialized.StringDictionary
    Private layersFrozen As New Specialized.StringDictionary


    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "3DSim_Legen"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbNewLine &
                     "Zeichnung als View in XY Ebene legen"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxGroupName_CAFMDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*;PLANQUADRAT;DALLELIA_SALZBURG;ZALSAVEX"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim retVal As Boolean = False
        Try

            retVal = True
        Catch ex As Exception
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Steps: thaw and switch on all layers, read the UCS axes in a short transaction, release it,
    ''' send the command input, then restore layer states. The success path returns True; the Catch
    ''' path has no Return, so the function yields False, the Boolean default.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

        Dim acTransaction As Transaction = Nothing
        Dim acDocLock As DocumentLock = Nothing


        Try

            ' Runs before the rotation, so every layer is thawed and on while the rotation input
            ' is sent.
            LayerStat_Save(AcadDoc)

            acDocLock = AcadDoc.LockDocument
            acTransaction = AcadDoc.Database.TransactionManager.StartTransaction
            Dim acBlkTblRec As BlockTableRecord = TORTERIOAcTools.getModelSpace(acTransaction, AcadDoc.Database)

            Dim zx, zy, zz, zrXY, zwAngle As Double
            zx = AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis.X
            zy = AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis.Y
            zz = AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis.Z

            ' zrXY is the length of the UCS Z axis projected onto the world XY plane; paired with
            ' zz it forms a 2D vector whose angle is the Z axis's elevation above that plane.
            zrXY = Math.Sqrt(zx * zx + zy * zy)

            zwAngle = mmath.AngleFromXAxis(Point3d.Origin, New Point3d(zrXY, zz, 0.0))

            ' Converts radians to degrees and takes the complement, giving the tilt from world Z.
            ' A UCS Z of (0,0,1) gives vector (0,1), angle π/2 and xlDegAngle 0; a UCS Z of
            ' (1,0,0) gives vector (1,0), angle 0 and xlDegAngle 90.
            Dim xlDegAngle As Double = 90.0 - 180 * zwAngle / Math.PI

            Dim xlZAngle As Double
            ' Direction of the UCS X axis projected onto world XY; its Z component is dropped.
            xlZAngle = mmath.AngleFromXAxis(Point3d.Origin,
                                            New Point3d(
                                            AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Xaxis.X,
                                            AcadDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Xaxis.Y, 0.0))

            Dim xlDegZAngle As Double = 180 * xlZAngle / Math.PI

            ' The transaction only read data. Committing and releasing it and the lock here,
            ' before any command is sent, leaves the document unlocked while the command input is
            ' processed.
            acTransaction.Commit()
            acTransaction.Dispose()
            acDocLock.Dispose()

            ' Reset view to top and perform single rotations
            Dim Comm1 As String = "bks" & vbCr & "ry" & vbCr & "90" & vbCr
            TORTERIOAcConn.AcSendCommand(Comm1)
            ' 101 passes of 10 ms give a pause of at least about a second before the first
            ' rotation is sent.
            For i As Integer = 0 To 100 Step 1
                Threading.Thread.Sleep(10)
            Next

            ' Rotates all objects about 0,0 by the negated tilt. A decimal comma is replaced
            ' because the command line reads a comma as a coordinate separator, so 12,5 is sent as
            ' -12.5.
            Dim Comm2 As String = "_rotate" & vbCr & "alle" & vbCr & vbCr & "0,0" & vbCr & "-" & xlDegAngle.ToString.Replace(",", ".") & vbCr
            TORTERIOAcConn.AcSendCommand(Comm2)

            ' Back to the world coordinate system before the plan view.
            Comm1 = "bks" & vbCr & "W" & vbCr
            TORTERIOAcConn.AcSendCommand(Comm1)

            Comm1 = "_plan" & vbCr & vbCr
            TORTERIOAcConn.AcSendCommand(Comm1)

            ' Second rotation, by the negated angle of the UCS X axis in degrees, formatted the
            ' same way.
            Comm2 = "_rotate" & vbCr & "alle" & vbCr & vbCr & "0,0" & vbCr & "-" & xlDegZAngle.ToString.Replace(",", ".") & vbCr
            TORTERIOAcConn.AcSendCommand(Comm2)

            ' Layer states are put back only after all command strings have been sent.
            LayerStat_Restore(AcadDoc)
            Return True

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error", ex)
            ' With no Finally here, the catch path disposes whatever was created before the
            ' failure.
            If Not acTransaction Is Nothing Then acTransaction.Dispose()
            If Not acDocLock Is Nothing Then acDocLock.Dispose()
            ' The layers that LayerStat_Save thawed or switched on are set back.
            LayerStat_Restore(AcadDoc)
        End Try


    End Function


    ''' <summary>
    ''' Records each frozen and each off layer by name, then thaws and switches on all of them in
    ''' one transaction. The dictionaries are recreated first, so states from an earlier run never
    ''' carry over.
    ''' </summary>
    Private Sub LayerStat_Save(ByVal acaddoc As Bricscad.ApplicationServices.Document)
        Dim acTransaction As Transaction = Nothing
        Dim acDocLock As DocumentLock = Nothing

        Try
            layersFrozen = New Specialized.StringDictionary
            layersOff = New Specialized.StringDictionary

            acDocLock = acaddoc.LockDocument
            acTransaction = acaddoc.Database.TransactionManager.StartTransaction

            Dim acLayerTbl As LayerTable
            acLayerTbl = acTransaction.GetObject(acaddoc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite)

            ' A layer that is both frozen and off lands in both dictionaries and is changed in
            ' both ways.
            For Each acObjId As ObjectId In acLayerTbl
                Dim acLayerTblRec As LayerTableRecord
                acLayerTblRec = acTransaction.GetObject(acObjId, Teigha.DatabaseServices.OpenMode.ForWrite)
                If acLayerTblRec.IsFrozen Then
                    layersFrozen.Add(acLayerTblRec.Name, acLayerTblRec.Name)
                    acLayerTblRec.IsFrozen = False
                End If
                If acLayerTblRec.IsOff Then
                    layersOff.Add(acLayerTblRec.Name, acLayerTblRec.Name)
                    acLayerTblRec.IsOff = False
                End If
            Next

            acTransaction.Commit()
            acTransaction.Dispose()
            acDocLock.Dispose()

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error", ex)
            acTransaction.Dispose()
            If Not acDocLock Is Nothing Then acDocLock.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Freezes again and switches off again only the layers named in the dictionaries; layers that
    ''' were already thawed and on before Save are left as they are.
    ''' </summary>
    Private Sub LayerStat_Restore(ByVal acaddoc As Bricscad.ApplicationServices.Document)
        Dim acTransaction As Transaction = Nothing
        Dim acDocLock As DocumentLock = Nothing

        Try

            acDocLock = acaddoc.LockDocument
            acTransaction = acaddoc.Database.TransactionManager.StartTransaction

            Dim acLayerTbl As LayerTable
            acLayerTbl = acTransaction.GetObject(acaddoc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite)

            For Each acObjId As ObjectId In acLayerTbl
                Dim acLayerTblRec As LayerTableRecord
                acLayerTblRec = acTransaction.GetObject(acObjId, Teigha.DatabaseServices.OpenMode.ForWrite)
                ' Lookup is by name, so a layer renamed between Save and Restore keeps its thawed
                ' or on state.
                If layersFrozen.ContainsKey(acLayerTblRec.Name) Then acLayerTblRec.IsFrozen = True
                If layersOff.ContainsKey(acLayerTblRec.Name) Then acLayerTblRec.IsOff = True
            Next

            acTransaction.Commit()
            acTransaction.Dispose()
            acDocLock.Dispose()

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error", ex)
            acTransaction.Dispose()
            If Not acDocLock Is Nothing Then acDocLock.Dispose()
        End Try
    End Sub


End Class
