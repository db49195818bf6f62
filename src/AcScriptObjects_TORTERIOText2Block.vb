' Fills one attribute of each matching block reference with the string of the nearest single-line
' text that lies within a maximum planar distance of the block's insertion point. executeFunction,
' the entry point inherited from CBoxBase, checks activation, locks the document and opens a
' transaction. It then gathers one selection of blocks by the block-layer filter and one of texts
' by the text-layer filter. For each block it scans all texts, keeps the closest one under MaxDist
' and writes that text into the attribute named by BlockAttribute. The five browsable properties
' are the configuration and must be set before executeFunction runs, since that is where they are
' read.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn


#Region "AcScriptObjects_TORTERIOText2Block"

<Serializable>
Public Class AcScriptObjects_TORTERIOText2Block
    Inherits CBoxBase

    ''' <summary>
    ''' An empty BlockName means every block reference passes the name test in executeFunction; how
    ''' an empty layer filter is treated is decided by getSelectionSet.
    ''' </summary>
    Private pBlockLayer As String = ""
    Private pBlockName As String = ""
    Private pTextLayer As String = ""
    Private pBlockAttribute As String = ""
    ''' <summary>
    ''' Distance limit in drawing units, compared with a strict less-than, so with the default 2.0 a
    ''' text exactly 2.0 away is rejected; zero or a negative value lets no text qualify, because
    ''' distances are never negative.
    ''' </summary>
    Private pMaxDist As Double = 2.0

#Region "Properties of this CBoxBase"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' The language is chosen by the prefix of the short code with case ignored, so "de"
            ' and "DE-AT" both give German and any other code falls back to English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Text zu Block finden"
            Else
                Return "Find Text to block"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String

        Get

            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name, a colon and a line break, followed by the
                ' localized item name.
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Text zu Block finden"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Find Text to block"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the integer language code, so it follows the same
            ' language switch as the texts above.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCKATT(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Text zu Block finden"
            Else
                Return "Find Text to block"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Return "Text zu Block finden"
        Else
            Return "Find Text to block"
        End If

    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-02-05"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-02-05"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName() As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"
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
            Debug.Print("initAssembly failed / " & ex.Message)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns False when the module is not activated or when any step throws; in every other case,
    ''' including empty selections, it returns True.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim out As Boolean = True
        With Me
            ' Activation is checked against the executing assembly before any lock or transaction
            ' exists, so the early return leaves nothing to clean up.
            Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            If Not .IsActivated(MyAssembly) Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Module not activated.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                Return False
            End If

            Dim trans As Transaction = Nothing
            Dim pDocLock As DocumentLock = Nothing
            Try

                ' The lock is taken before the transaction starts, and the Finally block releases
                ' them in reverse order: transaction first, then lock.
                pDocLock = AcadDoc.LockDocument
                trans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim myCurrentSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(trans, AcadDoc.Database, OpenMode.ForWrite)

                ' Blocks and texts are selected separately by their own layer filters, and both
                ' sets are opened for write inside the same transaction, so the attribute writes
                ' below belong to it.
                Dim sset As SelectionSet = TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, pBlockLayer, False, False, "")
                Dim ssetText As SelectionSet = TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, pTextLayer, False, False, "")
                Dim dbcoll As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(sset, trans, OpenMode.ForWrite)
                Dim dbcollText As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetText, trans, OpenMode.ForWrite)
                ' If either collection is Nothing or empty, no block is touched, but the
                ' transaction is still committed and the result stays True.
                If dbcollText IsNot Nothing AndAlso dbcollText.Count > 0 Then
                    If dbcoll IsNot Nothing AndAlso dbcoll.Count > 0 Then
                        For Each ent As Entity In dbcoll
                            ' The selection may hold other entity types, and only block
                            ' references are processed; a BlockName, when set, must match (Like,
                            ' case ignored).
                            If TypeOf ent Is BlockReference AndAlso (pBlockName = "" OrElse DirectCast(ent, BlockReference).Name.ToLower Like pBlockName.ToLower) Then
                                Dim br As BlockReference = ent
                                ' dist starts at Double.MaxValue so the first text in range always
                                ' wins; a later text replaces it only when strictly closer, so on
                                ' a tie the earlier text in selection order is kept. With MaxDist
                                ' 2 and texts at 1.5, 0.8 and 2.5, the 0.8 text is chosen and the
                                ' 2.5 text is never considered.
                                Dim dist As Double = Double.MaxValue
                                Dim distText As DBText = Nothing

                                For Each t As Entity In dbcollText
                                    ' Only single-line DBText objects are measured; any other
                                    ' entity in the text selection is skipped.
                                    If TypeOf t Is DBText Then
                                        Dim dt As DBText = t
                                        ' Distance is measured in the plane from the text's
                                        ' alignment point (its position for left-aligned text,
                                        ' whose alignment point is not set) to the block's
                                        ' insertion point, so differences in elevation are ignored.
                                        Dim tPos As Point3d = If(dt.HorizontalMode = TextHorizontalMode.TextLeft, dt.Position, dt.AlignmentPoint)
                                        Dim textDist As Double = mmath.GetDist2d(tPos, br.Position)
                                        ' Both conditions are needed: the first enforces the
                                        ' distance limit and the second keeps only the closest
                                        ' text found so far.
                                        If textDist < pMaxDist AndAlso textDist < dist Then
                                            distText = dt
                                            dist = textDist
                                        End If

                                    End If
                                Next
                                ' A block with no text inside MaxDist is left unchanged; otherwise
                                ' the chosen text's string is written to the BlockAttribute tag of
                                ' that block.
                                If distText IsNot Nothing Then
                                    'Die Blockattribute ausfüllen
                                    TORTERIOAcTools.BlockRefSetAttValue(trans, br.AttributeCollection, pBlockAttribute, distText.TextString, False, False)
                                End If

                            End If

                        Next

                    End If

                End If
                ' Commit makes the attribute writes permanent; when an exception occurs this line
                ' is skipped, and disposing the uncommitted transaction discards every change from
                ' this run.
                If out Then
                    trans.Commit()
                End If
            Catch ex As Exception
                ' The exception object is passed to the messaging call with a localized text, and
                ' the method then returns False.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei CBox-Function-Execute.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error in Cboc-function-executre.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                out = False
            Finally
                ' Runs on success and on failure, so the transaction and the document lock are
                ' both released on every path after they were acquired.
                If trans IsNot Nothing Then
                    trans.Dispose()
                    trans = Nothing
                End If
                If pDocLock IsNot Nothing Then
                    pDocLock.Dispose()
                End If
            End Try
        End With
        Return out
    End Function

#End Region

#Region "Eigenschaften"
    ''' <summary>
    ''' Each property shows in the property grid under "Function-Details" and only reads or writes
    ''' its backing field, without validation.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    <ComponentModel.DisplayName("Blocklayer")>
    <ComponentModel.Description("Layer containing the blocks" & vbNewLine & "Layer auf dem die Blöcke liegen")>
    <ComponentModel.Category("Function-Details")>
    Public Property BlockLayer() As String
        Get
            Return pBlockLayer
        End Get
        Set(ByVal value As String)
            pBlockLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Used as a VB Like pattern after both sides are lower-cased, so "door*" matches a block named
    ''' "DOOR_01"; an empty value matches every block.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    <ComponentModel.DisplayName("Blockname")>
    <ComponentModel.Description("name of the blocks" & vbNewLine & "Name der Blöcke")>
    <ComponentModel.Category("Function-Details")>
    Public Property BlockName() As String
        Get
            Return pBlockName
        End Get
        Set(ByVal value As String)
            pBlockName = value
        End Set
    End Property

    ''' <summary>
    ''' The tag of the attribute that receives the text string; it is passed unchanged to
    ''' BlockRefSetAttValue for every matched block.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    <ComponentModel.DisplayName("Blockattribut")>
    <ComponentModel.Description("attribute to be filled" & vbNewLine & "auszufüllendes Attribut")>
    <ComponentModel.Category("Function-Details")>
    Public Property BlockAttribute() As String
        Get
            Return pBlockAttribute
        End Get
        Set(ByVal value As String)
            pBlockAttribute = value
        End Set
    End Property

    <ComponentModel.Browsable(True)>
    <ComponentModel.DisplayName("Textlayer")>
    <ComponentModel.Description("Layer containing the texts" & vbNewLine & "Layer auf dem die Texte liegen")>
    <ComponentModel.Category("Function-Details")>
    Public Property TextLayer() As String
        Get
            Return pTextLayer
        End Get
        Set(ByVal value As String)
            pTextLayer = value
        End Set
    End Property
    ''' <summary>
    ''' A text counts only when its planar distance is strictly below this value; with 2.0, a text
    ''' 1.99 away qualifies and one 2.0 away does not.
    ''' </summary>
    <ComponentModel.Browsable(True)>
    <ComponentModel.DisplayName("Maxdistance")>
    <ComponentModel.Description("max Distance between block and Text" & vbNewLine & "Maximalabstand zwischen Block und Text")>
    <ComponentModel.Category("Function-Details")>
    Public Property MaxDist() As Double
        Get
            Return pMaxDist
        End Get
        Set(ByVal value As Double)
            pMaxDist = value
        End Set
    End Property

#End Region

End Class
#End Region
