' Five script commands, each a CBoxBase subclass, that edit block references in the active
' drawing. One moves blocks onto other blocks that share a NUMMER attribute value. Two build
' RAUM_ID attribute values from a floor prefix and each block's Nummer attribute. One derives
' Raumbuchnummer from RAUM_ID, and one rewrites a slice of RAUM_ID from a door-sign number. Each
' executeFunction locks the document, opens one transaction, selects blocks by name and layer
' pattern, edits them in place and commits once at the end. An exception that reaches the outer
' handler is logged, and the transaction is disposed without commit, so that run leaves the
' drawing unchanged.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports System.ComponentModel
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Moves each source block so that its insertion point lands on the target block carrying the same
''' NUMMER attribute text.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_BlockBaseMoveBIG
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Raumblöcke BIG Blockbasispunkte verschieben%INTERN%"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                "Verschiebt die Basispunkte der Raumblöcke zu den Raumnummern"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    ''' <summary>
    ''' No setup is needed; the Try holds only the assignment, so this returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try

            bRet = True

        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Both the source and the target selections search this one layer; unlike the other commands,
    ''' these fields have no browsable property, so they are fixed.
    ''' </summary>
    Private pSearchLayer As String = "B_126A"

    Private pSearchBlkName As String = "BodenBIG4_mod"

    Dim PSearchRBlkName As String = "BIG-Raumnr"

    ''' <summary>
    ''' Builds both collections first, then pairs them in a nested loop, so the work grows with
    ''' sources times targets.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim bRet = True

        Dim myDocumentLock As DocumentLock = Nothing
        Dim tx As Transaction = Nothing
        Try

            'lock the document
            myDocumentLock = AcadDoc.LockDocument

            tx = AcadDoc.Database.TransactionManager.StartTransaction


            Dim ssBlocks = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pSearchBlkName, pSearchLayer, True, False, "")
            Dim blocks = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssBlocks, tx, OpenMode.ForWrite)


            Dim ssRBlocks = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, PSearchRBlkName, pSearchLayer, True, False, "")
            Dim Rblocks = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssRBlocks, tx, OpenMode.ForWrite)

            ' Worked example: a source at (10,5) whose target sits at (12,8) gets the displacement
            ' (2,3) and ends at (12,8).
            For Each blk As BlockReference In blocks
                Dim strNummer = TORTERIOAcTools.BlockRefGetAttValue(tx, blk.AttributeCollection, "NUMMER")
                For Each Rblk As BlockReference In Rblocks
                    Dim strNummer2 = TORTERIOAcTools.BlockRefGetAttValue(tx, Rblk.AttributeCollection, "NUMMER")
                    ' Exit For means only the first target with equal text is used; a source with
                    ' no matching target keeps its position.
                    If strNummer = strNummer2 Then
                        ' The block is displaced as a whole, so its attributes move with it.
                        blk.TransformBy(Matrix3d.Displacement(Rblk.Position - blk.Position))
                        Exit For
                    End If
                Next
            Next

            ' Commit happens only after every source is processed; a failure earlier skips it.
            tx.Commit()
            bRet = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            bRet = False
        Finally
            ' Disposing a committed transaction just releases it; disposing an uncommitted one
            ' discards its edits.
            If Not tx Is Nothing Then tx.Dispose()
            If Not myDocumentLock Is Nothing Then myDocumentLock.Dispose()
        End Try
        Return bRet

    End Function


End Class
''' <summary>
''' Writes RAUM_ID on every selected block as floor prefix, first three and next three characters of
''' its Nummer attribute, creating the attribute when absent.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_IDGenBig
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "ID für BIG Pläne generieren%INTERN%"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                "Generiert Raum-IDs für BIG Pläne"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try

            bRet = True

        Catch ex As Exception
        End Try
        Return bRet
    End Function

    Private pSearchLayer As String = "B_126A"
    ''' <summary>
    ''' Browsable, DisplayName and Category expose these settings in a property grid;
    ''' executeFunction reads the backing fields directly.
    ''' </summary>
    <Browsable(True), DisplayName("Suchlayer"), Description("Layer auf dem die alten Blöcke liegen"), Category("Function-Details")> _
    Public Property SearchLayer() As String
        Get
            Return pSearchLayer
        End Get
        Set(ByVal value As String)
            pSearchLayer = value
        End Set
    End Property

    Private pSearchBlkName As String = "BodenBIG4_mod"
    <Browsable(True), DisplayName("SuchBlock"), Description("Blockname des gesuchten Blocks"), Category("Function-Details")> _
    Public Property SearchBlk() As String
        Get
            Return pSearchBlkName
        End Get
        Set(ByVal value As String)
            pSearchBlkName = value
        End Set
    End Property

    Private pNewLayer As String = "B_RKVID"
    <Browsable(True), DisplayName("Neuer Layer"), Description("Layer auf dem das neue Attribut erstellt wird"), Category("Function-Details")> _
    Public Property Newlayer() As String
        Get
            Return pNewLayer
        End Get
        Set(ByVal value As String)
            pNewLayer = value
        End Set
    End Property

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim bRet = True

        Dim tx As Transaction = Nothing
        Dim myDocumentLock As DocumentLock = Nothing
        Try

            tx = AcadDoc.Database.TransactionManager.StartTransaction
            'lock the document
            myDocumentLock = AcadDoc.LockDocument

            ' The layer is created before any new attribute is assigned to it further down.
            CBoxToolsCAD.createLayer(tx, AcadDoc.Database, pNewLayer, False)

            Dim ss = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pSearchBlkName, pSearchLayer, True, False, "")
            Dim blocks = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, tx, OpenMode.ForWrite)

            ' The first block's first attribute serves as template: its text style and height are
            ' reused for every attribute created here, so at least one block with one attribute
            ' must be selected.
            Dim FirstRef As BlockReference = blocks(0)
            Dim FirstAttRef As AttributeReference = tx.GetObject(FirstRef.AttributeCollection(0), OpenMode.ForRead)
            Dim AttStyleID As ObjectId = FirstAttRef.TextStyleId
            Dim AttHeight As Double = FirstAttRef.Height

            Dim docname As String = System.IO.Path.GetFileNameWithoutExtension(AcadDoc.Name)
            Dim fnArray = docname.Split("_")
            Dim Geschoss = fnArray(3)

            ' The floor prefix comes from the RAUM_ID of the first BIG_GESCHOSSTRAKT block on
            ' B_126A_GESCH; with none found the run fails and nothing is committed.
            Dim ssGeschossblock = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "BIG_GESCHOSSTRAKT", "B_126A_GESCH", True, False, "")
            Dim GeschossBlock = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssGeschossblock, tx, OpenMode.ForWrite)
            Dim GeschossRef As BlockReference = GeschossBlock(0)
            Dim Geschossnummer = TORTERIOAcTools.BlockRefGetAttValue(tx, GeschossRef.AttributeCollection, "RAUM_ID")

            ' docname is reused to hold that prefix for the loop.
            docname = Geschossnummer
            For Each Ref As BlockReference In blocks
                Dim Nummer As String = TORTERIOAcTools.BlockRefGetAttValue(tx, Ref.AttributeCollection, "Nummer")
                ' Example: prefix "P" and Nummer "012345" give "P-012-345"; a Nummer shorter than
                ' six characters throws and aborts the whole run.
                Dim RaumID As String = docname & "-" & Nummer.Substring(0, 3) & "-" & Nummer.Substring(3, 3)
                ' An existing RAUM_ID is opened for write and overwritten in place.
                Dim Attref = TORTERIOAcTools.BlockRefGetAttRef(tx, Ref.AttributeCollection, "RAUM_ID", OpenMode.ForWrite)
                If Not Attref Is Nothing Then
                    Attref.TextString = RaumID
                Else
                    ' The new attribute is placed relative to Anmerkung, so that attribute must
                    ' exist on any block lacking RAUM_ID.
                    Dim AttrefAnmerkung As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(tx, Ref.AttributeCollection, "Anmerkung", OpenMode.ForRead)
                    Dim NewAttRef As New AttributeReference(Point3d.Origin, RaumID, "RAUM_ID", AttStyleID)
                    NewAttRef.Layer = pNewLayer
                    NewAttRef.Height = AttHeight
                    ' Example: Anmerkung at (100,50) with template height 2 puts RAUM_ID at
                    ' (100,47), one and a half text heights lower.
                    NewAttRef.Position = New Point3d(AttrefAnmerkung.Position.X, AttrefAnmerkung.Position.Y - (AttHeight * 1.5), 0)
                    Ref.AttributeCollection.AppendAttribute(NewAttRef)
                End If

            Next


            tx.Commit()

            bRet = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            bRet = False
        Finally
            If Not tx Is Nothing Then tx.Dispose()
            If Not myDocumentLock Is Nothing Then myDocumentLock.Dispose()
        End Try
        Return bRet

    End Function


End Class
''' <summary>
''' Builds RAUM_ID from a fixed prefix plus a floor value translated through a database lookup; the
''' floor block gets the bare prefix and room blocks get room digits appended.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_IDGenBigGesch
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Neue ID für BIG Pläne generieren%INTERN%"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                "Generiert Gesch-IDs für BIG Pläne"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try

            bRet = True

        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' The trailing wildcard matches every layer whose name starts with B_126A.
    ''' </summary>
    Private pSearchLayer As String = "B_126A*"
    <Browsable(True), DisplayName("Suchlayer"), Description("Layer auf dem die alten Blöcke liegen"), Category("Function-Details")> _
    Public Property SearchLayer() As String
        Get
            Return pSearchLayer
        End Get
        Set(ByVal value As String)
            pSearchLayer = value
        End Set
    End Property

    Private pSearchBlkName As String = "*"
    <Browsable(True), DisplayName("SuchBlock"), Description("Blockname des gesuchten Blocks"), Category("Function-Details")> _
    Public Property SearchBlk() As String
        Get
            Return pSearchBlkName
        End Get
        Set(ByVal value As String)
            pSearchBlkName = value
        End Set
    End Property

    Private pNewLayer As String = "B_RKVID"
    <Browsable(True), DisplayName("Neuer Layer"), Description("Layer auf dem das neue Attribut erstellt wird"), Category("Function-Details")> _
    Public Property Newlayer() As String
        Get
            Return pNewLayer
        End Get
        Set(ByVal value As String)
            pNewLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a floor code from the file name to the Ebene value of the first matching row in the
    ''' code table.
    ''' </summary>
    Private Function UebersetzeGeschoss(ByVal gesch As String) As String
        ' Static keeps the cache alive across calls on this instance; StringDictionary stores keys
        ' in lower case, so lookups ignore case.
        Static uebersetzung As New System.Collections.Specialized.StringDictionary
        If uebersetzung.ContainsKey(gesch) Then Return uebersetzung.Item(gesch)
        ' The connection string, with its login, is kept in this DLL's configuration, not in the code.
        Dim Ole As New WeldezaOleDb(WeldezaOleDb.ConfiguredConnectionString("BIG_DEMO_CAD"))
        ' Doubling single quotes keeps the code inside the SQL string literal.
        Dim Tab As DataTable = Ole.RunQuery("Select Ebene from BIGCAFM_FM_GESCHOSS_CODES WHERE CODE='" & gesch.Replace("'", "''") & "'")
        If Tab.Rows.Count > 0 Then
            Dim wert As String = Tab.Rows(0).Item(0).ToString
            uebersetzung.Add(gesch, wert)
            Return wert
        Else
            ' A miss is not cached, so the next call queries again; the empty result leaves the
            ' prefix ending in "-".
            MsgBox("Kein Code gefunden(" & gesch & ")")
            Return ""
        End If
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim bRet = True

        Dim tx As Transaction = Nothing
        Dim myDocumentLock As DocumentLock = Nothing
        Try

            tx = AcadDoc.Database.TransactionManager.StartTransaction
            'lock the document
            myDocumentLock = AcadDoc.LockDocument

            CBoxToolsCAD.createLayer(tx, AcadDoc.Database, pNewLayer, False)

            Dim ss = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pSearchBlkName, pSearchLayer, True, False, "")
            Dim blocks = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, tx, OpenMode.ForWrite)

            ' Same template rule as the other ID command: style and height come from the first
            ' block's first attribute.
            Dim FirstRef As BlockReference = blocks(0)
            Dim FirstAttRef As AttributeReference = tx.GetObject(FirstRef.AttributeCollection(0), OpenMode.ForRead)
            Dim AttStyleID As ObjectId = FirstAttRef.TextStyleId
            Dim AttHeight As Double = FirstAttRef.Height
            Dim docname As String = System.IO.Path.GetFileNameWithoutExtension(AcadDoc.Name)
            Dim fnArray = docname.Split("_")
            ' The fifth underscore-separated part of the file name is the floor code; "a_b_c_d_E1"
            ' yields "E1", and a name with fewer than five parts throws.
            Dim Geschoss = fnArray(4)
            Geschoss = UebersetzeGeschoss(Geschoss)
            ' The prefix is the literal segments followed by the translated floor, e.g.
            ' "090881-001-" plus the lookup result.
            docname = ""
            docname += "090881"
            docname += "-"
            docname += "001"
            docname += "-"
            docname += Geschoss

            For Each Ref As BlockReference In blocks
                Dim Nummer As String = TORTERIOAcTools.BlockRefGetAttValue(tx, Ref.AttributeCollection, "Nummer")
                Dim RaumID As String
                ' Exact name match: the floor block takes the prefix alone and ignores its Nummer.
                If Ref.Name = "BIG_GeschossTrakt" Then
                    RaumID = docname
                Else
                    ' Example: prefix "090881-001-X" and Nummer "012345" give
                    ' "090881-001-X-012-345".
                    RaumID = docname & "-" & Nummer.Substring(0, 3) & "-" & Nummer.Substring(3, 3)
                End If
                ' Opened for read only to test presence; the value is written through
                ' BlockRefSetAttValue.
                Dim Attref = TORTERIOAcTools.BlockRefGetAttRef(tx, Ref.AttributeCollection, "RAUM_ID", OpenMode.ForRead)
                If Not Attref Is Nothing Then
                    TORTERIOAcTools.BlockRefSetAttValue(tx, Ref.AttributeCollection, "RAUM_ID", RaumID, False, False)
                Else
                    ' New attributes are placed one and a half text heights below W_m3, which must
                    ' then exist.
                    Dim AttrefWm3 As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(tx, Ref.AttributeCollection, "W_m3", OpenMode.ForRead)
                    Dim NewAttRef As New AttributeReference(Point3d.Origin, RaumID, "RAUM_ID", AttStyleID)
                    NewAttRef.Layer = pNewLayer
                    NewAttRef.Height = AttHeight
                    NewAttRef.Position = New Point3d(AttrefWm3.Position.X, AttrefWm3.Position.Y - (AttHeight * 1.5), 0)
                    Ref.AttributeCollection.AppendAttribute(NewAttRef)
                End If

            Next


            tx.Commit()

            bRet = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            bRet = False
        Finally
            If Not tx Is Nothing Then tx.Dispose()
            If Not myDocumentLock Is Nothing Then myDocumentLock.Dispose()
        End Try
        Return bRet

    End Function


End Class
''' <summary>
''' Copies the room digits out of each HB_RA_RAUMBLOCK RAUM_ID into its Raumbuchnummer attribute.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_RaumNummerBig
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Raumbuchnummer Big%INTERN%"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                "Generiert Raumbuchnummer"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try

            bRet = True

        Catch ex As Exception
        End Try
        Return bRet
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim bRet = True

        Dim tx As Transaction = Nothing
        Dim myDocumentLock As DocumentLock = Nothing

        Try
            tx = AcadDoc.Database.TransactionManager.StartTransaction
            myDocumentLock = AcadDoc.LockDocument

            ' Layer pattern "*" means blocks of this name on any layer are processed.
            Dim ss = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "HB_RA_RAUMBLOCK", "*", True, False, "")
            Dim blocks = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, tx, OpenMode.ForWrite)

            For Each Ref As BlockReference In blocks
                Dim RaumID As String = TORTERIOAcTools.BlockRefGetAttValue(tx, Ref.AttributeCollection, "RAUM_ID")
                ' Example: "090881-001-X-012-345" splits into five parts; parts 3 and 4 give
                ' "012345". A RAUM_ID with fewer than five parts throws and aborts the whole run.
                Dim raumIdParts As String() = RaumID.Split("-")
                Dim geschRaum As String = raumIdParts(3) & raumIdParts(4)
                TORTERIOAcTools.BlockRefSetAttValue(tx, Ref.AttributeCollection, "Raumbuchnummer", geschRaum, False, False)
            Next

            tx.Commit()

            bRet = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            bRet = False
        Finally
            If Not tx Is Nothing Then tx.Dispose()
            If Not myDocumentLock Is Nothing Then myDocumentLock.Dispose()
        End Try
        Return bRet

    End Function


End Class
''' <summary>
''' Replaces characters 15 to 17 of each room block's RAUM_ID with a three-digit number taken from
''' TUERSCHILDNUMMER.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_KombiWestID
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Kombiwest IDs korrigieren%INTERN%"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return Me.AcScriptItemGroupName & ": " & vbCrLf & _
                "AcadWeldeza-Kombiwest IDs korrigieren"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try

            bRet = True

        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' The trailing wildcard matches every layer whose name starts with B_HB_RA_EINF_B.
    ''' </summary>
    Private pSearchLayer As String = "B_HB_RA_EINF_B*"
    Private pSearchBlkName As String = "HB_RA_RAUMBLOCK"

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim bRet = True

        Dim tx As Transaction = Nothing
        Dim myDocumentLock As DocumentLock = Nothing

        Try
            tx = AcadDoc.Database.TransactionManager.StartTransaction
            myDocumentLock = AcadDoc.LockDocument

            Dim ss = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pSearchBlkName, pSearchLayer, True, False, "")
            Dim blocks = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, tx, OpenMode.ForWrite)

            For Each blk As BlockReference In blocks
                ' Per-block errors are swallowed here, so a bad block is skipped without a message
                ' while the others are still edited and committed.
                Try
                    Dim RaumID As String = TORTERIOAcTools.BlockRefGetAttValue(tx, blk.AttributeCollection, "RAUM_ID")
                    Dim Turnr As String = TORTERIOAcTools.BlockRefGetAttValue(tx, blk.AttributeCollection, "TUERSCHILDNUMMER")

                    ' The first 15 characters are kept unchanged; RAUM_ID must be at least 18
                    ' characters long, or this block is skipped.
                    Dim NewRaumID As String = RaumID.Substring(0, 15)
                    ' Example: TUERSCHILDNUMMER "1.2a" takes "1.2", drops the dot to "12", and
                    ' becomes "00012", which Right trims to "012"; "045" becomes "000045" and then
                    ' "045".
                    Dim NewTurNr As String = "000" & Turnr.Substring(0, 3).Replace(".", "")
                    NewTurNr = Right(NewTurNr, 3)

                    ' The three characters at index 15 to 17 are replaced and the rest from index
                    ' 18 is appended, so the length of RAUM_ID stays the same.
                    NewRaumID = NewRaumID & NewTurNr & RaumID.Substring(18)
                    TORTERIOAcTools.BlockRefSetAttValue(tx, blk.AttributeCollection, "RAUM_ID", NewRaumID, False, False)
                Catch ex As Exception

                End Try
            Next

            tx.Commit()

            bRet = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            bRet = False
        Finally
            If Not tx Is Nothing Then tx.Dispose()
            If Not myDocumentLock Is Nothing Then myDocumentLock.Dispose()
        End Try
        Return bRet

    End Function


End Class
