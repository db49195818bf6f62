''' <summary>
''' Explodes model-space block references whose name matches the BlkNameFilter pattern, then erases
''' the original references. When DestLayer is set, that layer is passed to createLayer first and
''' every exploded piece is moved onto it. Otherwise, ExplodeToOwnerSpace places the pieces without
''' any layer being set here. Both properties are edited as settings; executeFunction reads them in
''' one locked transaction that is committed at the end, so a failure leaves the drawing unchanged.
''' </summary>
<Serializable()> Public Class AcScriptObjects_ExpBlocksByName : Inherits CBoxBase

    Private pBlkNameFilter As String
    Private pDestLayer As String

    Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "Blöcke nach Name explodieren"
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & vbNewLine & "explodiert Blöcke nach einem Namesfilter"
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
            doclock = AcadDoc.LockDocument
            ta = AcadDoc.Database.TransactionManager.StartTransaction
            'Read the current space
            Dim BTRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ta, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)

            'Layer
            If pDestLayer <> String.Empty Then
                'CAD-Box layers
                CBoxToolsCAD.createLayer(ta, AcadDoc.Database, pDestLayer, False)
            End If


            ' Only entities directly in model space are examined; references nested inside other
            ' blocks are not opened.
            For Each entityId As Teigha.DatabaseServices.ObjectId In BTRec
                Dim entityToEx As Teigha.DatabaseServices.Entity = ta.GetObject(entityId, Teigha.DatabaseServices.OpenMode.ForRead)
                If TypeOf (entityToEx) Is Teigha.DatabaseServices.BlockReference Then
                    Dim blockReference As Teigha.DatabaseServices.BlockReference = DirectCast(entityToEx, Teigha.DatabaseServices.BlockReference)
                    Debug.Print(blockReference.Name)
                    ' Like is applied with both sides lowercased, so filter "fenster*" matches
                    ' "FENSTER_01", and "#" stands for one digit. A Nothing filter throws at the
                    ' first block reference, which ends the run without a commit.
                    If blockReference.Name.ToLower Like pBlkNameFilter.ToLower Then
                        ' Only a matching reference is opened for write, so entities on locked
                        ' layers elsewhere do not stop the run.
                        blockReference.UpgradeOpen()
                        ' DestLayer returns pDestLayer. In VB, Nothing compares equal to
                        ' String.Empty, so an unset layer takes the ExplodeToOwnerSpace branch.
                        If DestLayer <> String.Empty Then
                            '-2014.09.16 Add Explode beahvior
                            Dim objColl As New Teigha.DatabaseServices.DBObjectCollection
                            ' Explode only fills objColl with new entities that are not yet in the
                            ' database. They are saved only because each one is appended to model
                            ' space and registered with the transaction below.
                            blockReference.Explode(objColl)
                            blockReference.Erase()
                            For Each part As Teigha.DatabaseServices.Entity In objColl
                                ' Every piece is put on pDestLayer, replacing whatever layer it
                                ' had inside the block.
                                part.Layer = pDestLayer
                                BTRec.AppendEntity(part)
                                ta.AddNewlyCreatedDBObject(part, True)
                            Next
                        Else
                            blockReference.ExplodeToOwnerSpace()
                            blockReference.Erase()
                        End If
                    End If
                End If
            Next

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

    ''' <summary>
    ''' An empty or unset value leaves piece layers to ExplodeToOwnerSpace. Any other name is passed
    ''' to createLayer at the start of each run and receives every exploded piece.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Ziellayer")> _
    <System.ComponentModel.Description("Auf welchen Layer kommen die Einzelelemente")> _
    <System.ComponentModel.Category("Function-Details")> _
    Public Property DestLayer As String
        Get
            Return pDestLayer
        End Get
        Set(value As String)
            pDestLayer = value
        End Set
    End Property

End Class
