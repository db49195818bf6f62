''' <summary>
''' Prefixes the drawing's file name to the names of block definitions whose lowercased name matches
''' the lowercased BlkNameFilter pattern. The read-only overrides only supply the menu text, group,
''' enabled flag and a company wildcard to the base class, and initAssembly does no setup.
''' executeFunction does all the work in one call: it locks the document, opens one transaction,
''' renames entries in the block table and commits, so a failure anywhere leaves every name
''' unchanged. BlkNameFilter is the only setting exposed for editing; with Nothing, the first named
''' block raises an exception, which is reported, and nothing is renamed.
''' </summary>
<Serializable()> Public Class AcScriptObjects_AddFileName2Blk : Inherits CBoxBase

    Private pBlkNameFilter As String
    Private pDestLayer As String

    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "Dateinamen zu Blocknamen hinzufügen (ersetzt durch 'Blockdefinitionen umbenennen, DWG-Dateiname als Präfix vor den Blocknamen setzen')"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & vbNewLine & "Hängt Dateinamen zu Blöcken (ersetzt durch 'Blockdefinitionen umbenennen, DWG-Dateiname als Präfix vor den Blocknamen setzen')"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' ret is set to True inside the Try, and nothing there can throw, so this method always
        ' returns True.
        Dim ret As Boolean = False
        Try
            '*relaod** Need element for specific scenarios
            ret = True
        Catch ex As Exception

        End Try
        Return ret
    End Function
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = True
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doclock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Try
            ' The lock is taken before the transaction, and the Finally releases them in reverse
            ' order: transaction first, then lock.
            doclock = AcadDoc.LockDocument
            'let's start the transaction
            ta = AcadDoc.Database.TransactionManager.StartTransaction

            'Read the current space
            Dim BTRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ta, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)

            'Layer
            If pDestLayer <> String.Empty Then
                'CAD-Box layers
                CBoxToolsCAD.createLayer(ta, AcadDoc.Database, pDestLayer, False)
            End If


            ' The block definitions--------
            Dim BlkTable As Teigha.DatabaseServices.BlockTable =
                ta.GetObject(AcadDoc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite)
            ' All block table records are visited; the spaces and anonymous blocks keep their
            ' names, so a filter like "*" renames only the named blocks.
            For Each BlkId As Teigha.DatabaseServices.ObjectId In BlkTable
                Dim Blk As Teigha.DatabaseServices.BlockTableRecord =
                    ta.GetObject(BlkId, Teigha.DatabaseServices.OpenMode.ForWrite)
                '--- Name Filter
                If Not Blk.IsLayout AndAlso Not Blk.IsAnonymous AndAlso Blk.Name.ToLower Like pBlkNameFilter.ToLower Then
                    ' AcadDoc.Name holds the full path, and GetFileNameWithoutExtension strips the
                    ' folder and extension. For Plan.dwg and filter "tür*", block "Tür_01" becomes
                    ' "Plan_Tür_01"; its original case is kept because ToLower is used only for
                    ' the test. A second run adds the prefix again whenever the new name still
                    ' matches, as with "*".
                    Blk.Name = System.IO.Path.GetFileNameWithoutExtension(AcadDoc.Name) & "_" & Blk.Name
                End If
            Next

            ' Renames are saved only here; on an exception the Finally disposes the uncommitted
            ' transaction, so every rename is rolled back.
            ta.Commit()
            ret = True
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAll, False, Nothing)
            ret = False
        Finally
            If ta IsNot Nothing Then
                ta.Dispose()
            End If
            If doclock IsNot Nothing Then doclock.Dispose()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' This is a VB Like pattern (*, ?, #, [list]), and both sides are lowercased before
    ''' comparison, so "TÜR*" and "tür*" act the same.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Blocknamenfilter")> _
    <System.ComponentModel.Description("Filter welche Blocknamen explodiert werden")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property BlkNameFilter As String
        Get
            Return pBlkNameFilter
        End Get
        Set(value As String)
            pBlkNameFilter = value
        End Set
    End Property


End Class
