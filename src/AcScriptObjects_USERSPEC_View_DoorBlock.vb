' Turns door-number block references into a polyline on a target layer and fills two attributes of
' each block with identifiers built from its other attributes. executeFunction selects blocks
' matching SourceBlkName on layers matching SourceBlkLayer, makes sure DestPolyLayer exists, and
' explodes each selected block reference. Of the exploded parts, the first polyline is moved to
' the destination layer and all other parts are erased. While walking the parts, two strings are
' composed from the block's own attributes and written to the RKV-TP and RKV-AKS attributes. All
' work runs in one transaction that is committed only when no exception occurs.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry


Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

#Region "AcScriptObjects_USERSPEC_View_DoorBlock"

<Serializable>
Public Class AcScriptObjects_USERSPEC_View_DoorBlock
    Inherits CBoxBase

#Region "Fields"
    Private pSourceBlkName As String = "GAR-61-B0-xxx-TURNUMMER"
    ''' <summary>
    ''' The layer filter defaults to the wildcard "*", while the block-name and destination-layer
    ''' defaults are fixed names.
    ''' </summary>
    Private pSourceBlkLayer As String = "*"
    Private pDestPolyLayer As String = "GAR-35-B0-683-TURFLAECHE"


#End Region

#Region "Properties of this CBoxBase"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Vie-Doorblock"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            ' The description is only the group name, a colon and a line break, with no item text
            ' after it.
            Return Me.AcScriptItemGroupName & ": " & vbNewLine & ""
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPEC(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            ' Two patterns separated by a semicolon, the first ending in a wildcard.
            Return "TORTERIO_*;VIE"
        End Get
    End Property
#End Region

#Region "Standards"
    ''' <summary>
    ''' Path is ignored and nothing in the Try block can throw, so the result is always True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim result As Boolean = False
        Try
            result = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return result
    End Function
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim trans As Transaction = Nothing
        Dim pDocLock As DocumentLock = Nothing
        Try

            ' The transaction starts before the document lock is taken; the Finally block disposes
            ' the transaction first and the lock second.
            trans = AcadDoc.Database.TransactionManager.StartTransaction
            pDocLock = AcadDoc.LockDocument

            Dim myCurrentSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(trans, AcadDoc.Database, OpenMode.ForWrite)
            Dim sset As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pSourceBlkName, pSourceBlkLayer, True, False, "")
            Dim dbcoll As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(sset, trans, OpenMode.ForWrite)
            ' The destination layer is created or looked up once, before the loop, so every kept
            ' polyline can be given its id.
            Dim DestLayID = TORTERIOAcTools.createLayer(trans, AcadDoc.Database, pDestPolyLayer, 42, -1, 0.0, "", True, True, 0)
            ' The loop variable is typed as BlockReference, so an object of any other type in the
            ' collection would throw, and the whole run would end with False and no commit.
            For Each br As BlockReference In dbcoll
                Dim parts As DBObjectCollection = TORTERIOAcTools.BlockRefExplode(trans, AcadDoc.Database, br)
                ' The flag is reset for each block, so each block keeps at most one polyline. For
                ' parts [Line, Polyline, Polyline, Text], only the first Polyline is kept and
                ' moved, and the other three parts are erased.
                Dim first As Boolean = False
                For Each ent As Entity In parts
                    Debug.Print(ent.ToString)
                    If Not first AndAlso TypeOf ent Is Polyline Then
                        'nur die erste Pline auf dem Destlayer ablegen.
                        first = True
                        ent.LayerId = DestLayID
                    Else
                        'alle anderen löschen!
                        ent.Erase()
                    End If
                    Dim valueAKS As String
                    Dim valueTP As String

                    ' The TP value concatenates six attributes, with dots after the second and
                    ' fourth, so values "A", "B", "C", "D", "E" and "F" give "AB.CD.EF".
                    valueTP = TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TP-Standort") & _
                              TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TP-Objekt") & "." & _
                              TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TP-Anlagengruppe") & _
                              TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TP-Anlagennummer") & "." & _
                              TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TP-Baugruppe") & _
                              TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TP-Baugruppennummer")

                    TORTERIOAcTools.BlockRefSetAttValue(trans, br.AttributeCollection, "RKV-TP", valueTP, False, False)


                    ' The AKS value joins the first three attributes with spaces and puts a dot
                    ' before the last one, so values 1, 2, 3, 4 and 5 give "1 2 3 4.5".
                    valueAKS = TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TURNUMMER-BAUTEIL") & " " & _
                               TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TURNUMMER-EBENE") & " " & _
                               TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TURNUMMER-MODUL") & " " & _
                               TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TURNUMMER-AKS-NR") & "." & _
                               TORTERIOAcTools.BlockRefGetAttValue(trans, br.AttributeCollection, "GAR-TURNUMMER-NUMMER")

                    TORTERIOAcTools.BlockRefSetAttValue(trans, br.AttributeCollection, "RKV-AKS", valueAKS, False, False)

                Next

            Next
            ' Commit is reached only when every block has been processed without an exception, so
            ' the erasures, layer changes and attribute writes take effect together.
            trans.Commit()

            Return True
        Catch ex As System.Exception
            ' Any exception is swallowed without a message; disposing the uncommitted transaction
            ' in Finally then discards all changes from this run.
            Return False
        Finally
            If trans IsNot Nothing Then trans.Dispose()
            If pDocLock IsNot Nothing Then pDocLock.Dispose()
        End Try
    End Function
#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' The name and layer filters are passed unchanged to getSelectionSet_ByBlockNames when
    ''' executeFunction runs.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    <ComponentModel.DefaultValue(1)>
    <ComponentModel.DisplayName("Quellblockname-Filter")>
    <ComponentModel.Description("Filter für den Quellblockname." & vbNewLine)>
    <ComponentModel.Category("Function-Details")>
    Public Property SourceBlkName() As String
        Get
            Return Me.pSourceBlkName
        End Get
        Set(ByVal value As String)
            Me.pSourceBlkName = value
        End Set
    End Property

    <ComponentModel.Browsable(True)>
    <ComponentModel.DefaultValue(1)>
    <ComponentModel.DisplayName("Quellblocklayer-Filter")>
    <ComponentModel.Description("Filter für den Quellblocklayer." & vbNewLine)>
    <ComponentModel.Category("Function-Details")>
    Public Property SourceBlkLayer() As String
        Get
            Return Me.pSourceBlkLayer
        End Get
        Set(ByVal value As String)
            Me.pSourceBlkLayer = value
        End Set
    End Property
    ''' <summary>
    ''' The layer named here is created if needed and receives the kept polyline of each block.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    <ComponentModel.DefaultValue(1)>
    <ComponentModel.DisplayName("Ziel Polylinien Layer")>
    <ComponentModel.Description("Layer auf dem die Polylinie erstellt wird." & vbNewLine)>
    <ComponentModel.Category("Function-Details")>
    Public Property DestPolyLayer() As String
        Get
            Return Me.pDestPolyLayer
        End Get
        Set(ByVal value As String)
            Me.pDestPolyLayer = value
        End Set
    End Property

#End Region

End Class


#End Region
