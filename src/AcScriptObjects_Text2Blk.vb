' Places a block at each single-line text on a given layer whose content matches a pattern, using
' the text's position and rotation. The block's attributes are filled from a CSV row whose ID
' column equals the text. The CSV is first read into a dictionary keyed by that column, then the
' mapping property names which field goes into which attribute. The texts themselves are left in
' place, and everything is committed in one transaction under a document lock.
Imports System.ComponentModel
Imports CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports Bricscad.ApplicationServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools

<Serializable()>
Public Class AcScriptObjects_Text2Blk
    Inherits CBoxBase

    Private pTextLayer As String = "RAUM-BESCHRIFTUNG"
    ''' <summary>
    ''' A VB Like pattern: * is any run of characters and # one digit, so "B1-02" matches and "B1-2"
    ''' does not.
    ''' </summary>
    Private pTextFilter As String = "*-##"
    Private pCSVFile As String = "W:\KUNDEN\Pelriro\PELRIRO\Projekt Planschrank BT0204_Teil1\Flaechen_BT_0204.csv"
    Private pDestBlkName As String = "HB_RA_RAUMBLOCK"
    Private pDestLayerName As String = "B_HB_RA_EINF_B"
    ''' <summary>
    ''' Zero-based field index of the ID, which is matched against the text content.
    ''' </summary>
    Private pIDSpalte As Integer = 1
    ''' <summary>
    ''' Entries are "field|attribute", separated by semicolons. Example: "2|RAUMNUTZUNG" writes
    ''' field 2 of the matched row into attribute RAUMNUTZUNG.
    ''' </summary>
    Private pSpalte2AttName As String = "2|RAUMNUTZUNG;3|FLAECHE;1|TUERSCHILDNUMMER;0|RAUM_ID"
    ''' <summary>
    ''' Applied equally on all three axes.
    ''' </summary>
    Private pDestBlkScale As Double = 1

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Texte auf Blöcke umwandeln (CSV)%INTERN%"


        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return AcScriptItemGroupName + ": " + vbCrLf + "Texte auf Blöcke umwandeln (CSV)"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxGroupName_CADDIV(LanguageCodeAsInt)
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


    <Browsable(True), _
  DisplayName("Text Layer"), _
  Description("auf welchem Layer liegen die zu suchenden Texte"), _
  Category("Function-Details")> _
    Public Property TextLayer() As String
        Get
            Return pTextLayer
        End Get
        Set(value As String)
            pTextLayer = value
        End Set
    End Property

    <Browsable(True), _
  DisplayName("Text Filter"), _
  Description("Suchmuster für den Text"), _
  Category("Function-Details")> _
    Public Property TextFilter() As String
        Get
            Return pTextFilter
        End Get
        Set(value As String)
            pTextFilter = value
        End Set
    End Property

    <Browsable(True), _
 DisplayName("CSV Datei"), _
 Description("Datei aus der die restlichen Infos gelesen werden"), _
 Category("Function-Details")> _
    Public Property CSVFile() As String
        Get
            Return pCSVFile
        End Get
        Set(value As String)
            pCSVFile = value
        End Set
    End Property

    <Browsable(True), _
DisplayName("Blockname"), _
Description("Name des einzufügenden Blockes"), _
Category("Function-Details")> _
    Public Property DestBlkName() As String
        Get
            Return pDestBlkName
        End Get
        Set(value As String)
            pDestBlkName = value
        End Set
    End Property

    <Browsable(True), _
DisplayName("Blocklayer"), _
Description("Layer des einzufügenden Blockes"), _
Category("Function-Details")> _
    Public Property DestLayerName() As String
        Get
            Return pDestLayerName
        End Get
        Set(value As String)
            pDestLayerName = value
        End Set
    End Property

    <Browsable(True), _
DisplayName("Blockskalierung"), _
Description("Skalierung des einzufügenden Blockes"), _
Category("Function-Details")> _
    Public Property DestBlkScale() As Double
        Get
            Return pDestBlkScale
        End Get
        Set(value As Double)
            pDestBlkScale = value
        End Set
    End Property

    <Browsable(True), _
DisplayName("ID Spalte"), _
Description("Spalte in der die ID steht"), _
Category("Function-Details")> _
    Public Property IDSpalte() As Integer
        Get
            Return pIDSpalte
        End Get
        Set(value As Integer)
            pIDSpalte = value
        End Set
    End Property

    <Browsable(True), _
DisplayName("Spalte zu Attribut"), _
Description("Welche Spalte der CSV soll in welches Attribut geschrieben werden(Spalte|Attribut)"), _
Category("Function-Details")> _
    Public Property Spalte2AttName() As String
        Get
            Return pSpalte2AttName
        End Get
        Set(value As String)
            pSpalte2AttName = value
        End Set
    End Property


    Public Overrides Function initAssembly(ByVal Path As String) As Boolean


        initAssembly = False

        Try

            initAssembly = True

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' With no CSV file, blocks are still inserted but get no attribute values from it.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean


        Dim ta As Transaction = Nothing
        Dim dl As DocumentLock = Nothing
        Try
            ta = AcadDoc.Database.TransactionManager.StartTransaction

            dl = AcadDoc.LockDocument


            Dim modsp As BlockTableRecord = getModelSpace(ta, AcadDoc.Database, OpenMode.ForWrite)
            ' StringDictionary stores keys lower-cased, so looking up a text ignores case.
            Dim dict As New Specialized.StringDictionary

            If Not pCSVFile Is Nothing AndAlso IO.File.Exists(pCSVFile) Then
                Dim lines As String() = IO.File.ReadAllLines(pCSVFile)


                For Each ln As String In lines
                    Dim splitted As String() = ln.Split(";")
                    ' A row is kept only if it has the ID field and that field is non-empty. The
                    ' first row with a given ID wins. Example: "x;B1-02;Büro;12,5" with ID column
                    ' 1 is stored under "B1-02".
                    If splitted.Length > pIDSpalte AndAlso splitted(IDSpalte) <> String.Empty AndAlso Not dict.ContainsKey(splitted(IDSpalte)) Then
                        dict.Add(splitted(IDSpalte), ln)
                    End If
                Next

            End If


            Dim lid As ObjectId = createLayer(ta, AcadDoc.Database, pDestLayerName, False)

            Dim _mtext As String = ""

            Dim selset As SelectionSet = getSelectionSet(AcadDoc.Editor, pTextLayer, True, False, "")

            If Not selset Is Nothing AndAlso selset.GetObjectIds.Length > 0 Then

                ' Opened only for read, since the texts are read and not changed.
                Dim dboc As DBObjectCollection = SelectionSet_to_DBObjectCollection(selset, ta, OpenMode.ForRead)

                For Each ent As Entity In dboc
                    If TypeOf ent Is DBText Then
                        Dim dbt As DBText = ent
                        If dbt.TextString Like pTextFilter Then

                            ' The block takes the text's insertion point and rotation.
                            Dim id As ObjectId = BlockRefInsert(ta, modsp, pDestBlkName, dbt.Position, lid, New Scale3d(pDestBlkScale, pDestBlkScale, pDestBlkScale), dbt.Rotation, True, TORTERIOMessaging.MsgTypes.All)
                            Debug.Print(pDestBlkName)

                            ' An invalid id means the block could not be inserted. The loop stops,
                            ' and blocks placed before are still committed.
                            If id.IsValid Then

                                Dim newbr As BlockReference = ta.GetObject(id, OpenMode.ForWrite)

                                If dict.ContainsKey(dbt.TextString) Then
                                    Dim splitted As String() = dict(dbt.TextString).Split(";")
                                    Dim st() As String = pSpalte2AttName.Split(";")
                                    For Each s As String In st
                                        ' The index is parsed with CInt. A non-numeric index, or a
                                        ' row with fewer fields than an index, throws, which ends
                                        ' the run through the Catch without committing.
                                        Dim idat As Integer = CInt(s.Split("|")(0))
                                        Dim att As String = s.Split("|")(1)

                                        BlockRefSetAttValue(ta, newbr.AttributeCollection, att, splitted(idat), False, False)

                                    Next


                                Else
                                    ' Texts that match the pattern but have no CSV row keep their
                                    ' new block without attribute values and are collected here.
                                    _mtext += dbt.TextString & vbCrLf
                                End If
                            Else
                                MsgBox("Zielblock nicht in Zeichnung definiert. Bearbeitung wird abgebrochen.")
                                Exit For
                            End If


                        End If

                    End If
                Next

            End If


            ta.Commit()
            ta.Dispose()
            dl.Dispose()
            Return True

        Catch ex As Exception
            ' The error is reported, the transaction is disposed uncommitted, and the function
            ' returns its default False.
            TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ta.Dispose()
            If Not dl Is Nothing Then
                dl.Dispose()
            End If
        End Try
    End Function

End Class
