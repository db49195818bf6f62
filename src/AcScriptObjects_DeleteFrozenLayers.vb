''' <summary>
''' Deletes each layer that is frozen or switched off, apart from one name excluded in the loop,
''' together with the entities on it, in one transaction. For each such layer, executeFunction first
''' erases matching entities in model space, then in every block table record, then in the attribute
''' references of model-space block references, and only then erases the layer record itself.
''' CleanLayersByBTR and CleanLayersByBlk hold the erase logic for each container; each catches and
''' reports its own errors, so one failing container does not stop the rest. Layer "0" is passed to
''' both helpers, but both return at once for it.
''' </summary>
<Serializable()> Public Class AcScriptObjects_DeleteFrozenLayers : Inherits CBoxBase


    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "Elemente auf gefrorenen Elementen löschen"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & vbNewLine & "Löschen aller eLemente, die auf gefrorenen Elementen liegen"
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
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Dim doclock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Try
            'let's start the transaction
            ta = AcadDoc.Database.TransactionManager.StartTransaction
            doclock = AcadDoc.LockDocument

            'Read the current space
            Dim BTRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ta, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)


            Dim layerTable As Teigha.DatabaseServices.LayerTable
            ' The table itself is only read; each record is opened for write so that Erase can
            ' later be called on it.
            layerTable = ta.GetObject(AcadDoc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead)

            For Each layerId As Teigha.DatabaseServices.ObjectId In layerTable
                Dim layerRecord As Teigha.DatabaseServices.LayerTableRecord =
                    ta.GetObject(layerId, Teigha.DatabaseServices.OpenMode.ForWrite)
                ' Frozen and off are treated alike, and either one qualifies the layer. The name
                ' check uses ToUpper, so the excluded layer matches whatever its case.
                If (layerRecord.IsFrozen OrElse layerRecord.IsOff) AndAlso
                    layerRecord.Name.ToUpper <> "__TORTERIO_ATT_WG" Then  'Not "__TORTERIO_ATT_WG" because the layer will be deleted with the object
                    'First cleanup in current space
                    CleanLayersByBTR(AcadDoc, ta, BTRec, layerRecord.Name)

                    Dim blkTable As Teigha.DatabaseServices.BlockTable
                    blkTable = ta.GetObject(AcadDoc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite)

                    ' All records are visited, including layouts and anonymous blocks, so entities
                    ' on the layer are also removed from inside block definitions, which changes
                    ' every reference to those blocks.
                    For Each blockId As Teigha.DatabaseServices.ObjectId In blkTable
                        Dim Blk As Teigha.DatabaseServices.BlockTableRecord =
                            ta.GetObject(blockId, Teigha.DatabaseServices.OpenMode.ForWrite)
                        CleanLayersByBTR(AcadDoc, ta, Blk, layerRecord.Name)
                    Next

                    'Inside Blocks acitvate to delete elements. Keine Ahnung warum.
                    For Each objectId As Teigha.DatabaseServices.ObjectId In BTRec
                        Dim enTmp As Teigha.DatabaseServices.Entity =
                        ta.GetObject(objectId, Teigha.DatabaseServices.OpenMode.ForRead)
                        If TypeOf (enTmp) Is Teigha.DatabaseServices.BlockReference Then
                            Dim bRef As Teigha.DatabaseServices.BlockReference = DirectCast(enTmp, Teigha.DatabaseServices.BlockReference)
                            CleanLayersByBlk(AcadDoc, ta, bRef, layerRecord.Name)
                        End If
                    Next

                    ' A layer that cannot be erased (layer 0, the current layer) is reported and
                    ' stays; the other layers are still erased.
                    Try
                        layerRecord.Erase()
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAll, False, Nothing)
                    End Try
                End If
            Next

            ' Entity and layer erasures become permanent together here. Errors caught inside the
            ' helpers do not prevent this commit, so erasures made before such an error are kept;
            ' an exception reaching the outer Catch discards them all.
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

    Private Sub CleanLayersByBTR(acaddoc As Bricscad.ApplicationServices.Document, ta As Teigha.DatabaseServices.Transaction, btr As Teigha.DatabaseServices.BlockTableRecord, layername As String)
        Try
            ' Layer "0" is never cleaned, so its entities survive even when that layer is frozen
            ' or off.
            If layername = "0" Then Exit Sub
            ' An exception skips the rest of this record, but entities already erased in it stay
            ' erased within the transaction.
            For Each entityId As Teigha.DatabaseServices.ObjectId In btr
                Dim entity As Teigha.DatabaseServices.Entity = ta.GetObject(entityId, Teigha.DatabaseServices.OpenMode.ForRead)
                ' Compared case-insensitively. Only matching entities are opened for write, so one
                ' on another (locked) layer does not end the scan; an exception is reported.
                If entity.Layer.ToLower = layername.ToLower Then
                    entity.UpgradeOpen()
                    entity.Erase()
                End If
            Next
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAll, False, Nothing)
        End Try
    End Sub
    Private Sub CleanLayersByBlk(acaddoc As Bricscad.ApplicationServices.Document, ta As Teigha.DatabaseServices.Transaction, blk As Teigha.DatabaseServices.BlockReference, layername As String)
        Try
            If layername = "0" Then Exit Sub
            ' Only the reference's own attribute collection is scanned; the entities of the block
            ' definition are handled by CleanLayersByBTR.
            For Each attId As Teigha.DatabaseServices.ObjectId In blk.AttributeCollection
                Dim entity As Teigha.DatabaseServices.Entity = ta.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForRead)
                ' This uses the same case-insensitive test as CleanLayersByBTR, so layer "Hidden"
                ' matches an attribute on "HIDDEN".
                If entity.Layer.ToLower = layername.ToLower Then
                    entity.UpgradeOpen()
                    entity.Erase()
                End If
            Next
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ShowAll, False, Nothing)
        End Try
    End Sub
End Class
