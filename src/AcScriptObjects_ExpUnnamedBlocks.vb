''' <summary>
''' Explodes each block reference in model space whose name contains "*", which marks an anonymous
''' block in the drawing database, and erases the originals. ExplodeToOwnerSpace puts the pieces
''' into the space that owns the reference, and all changes are committed together at the end of
''' executeFunction.
''' </summary>
<Serializable()> Public Class AcScriptObjects_ExpUnnamedBlocks : Inherits CBoxBase


    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "Unbenannte Blöcke explodieren%INTERN%"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & vbNewLine & "explodiert alle unbenannten Blöcke"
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
        Dim doclock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Try
            doclock = AcadDoc.LockDocument
            'let's start the transaction
            ta = AcadDoc.Database.TransactionManager.StartTransaction

            'Read the current space
            Dim BTRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ta, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)


            ' Only entities directly in model space are scanned; anonymous references nested
            ' inside other blocks or placed in paper space are not exploded.
            For Each entityId As Teigha.DatabaseServices.ObjectId In BTRec
                Dim entityToEx As Teigha.DatabaseServices.Entity = ta.GetObject(entityId, Teigha.DatabaseServices.OpenMode.ForRead)
                If TypeOf (entityToEx) Is Teigha.DatabaseServices.BlockReference Then
                    Dim blockReference As Teigha.DatabaseServices.BlockReference = DirectCast(entityToEx, Teigha.DatabaseServices.BlockReference)
                    ' Debug.Print is compiled only when DEBUG is defined and has no effect on the
                    ' result.
                    Debug.Print(blockReference.Name)
                    ' Named blocks cannot contain "*", so a name such as "*U12" matches while
                    ' "Tür" is skipped.
                    If blockReference.Name.Contains("*") Then
                        ' Only matching references are opened for write, so the scan of all other
                        ' entities stays read-only.
                        blockReference.UpgradeOpen()
                        blockReference.ExplodeToOwnerSpace()
                        blockReference.Erase()
                    End If
                End If
            Next

            ' On any exception the transaction is disposed uncommitted, so no reference is
            ' exploded.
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


End Class
