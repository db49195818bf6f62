Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Turns each block reference on the block layer into one two-vertex polyline with width on the
''' polyline layer, then erases the entities produced by exploding the block.
''' </summary>
<Serializable>
Public Class AcScriptObjects_DRALAZO_Blk2Polyline
    Inherits CBoxBase
    ''' <summary>
    ''' Used as start width, end width and constant width of every new polyline. It is edited as a
    ''' string through TextLFolderayer.
    ''' </summary>
    Private pPolywidth As Double = 0.2
    Private pBlkLayer As String = "BRANDABSCHNITTE"
    Private pPolyLayer As String = "BRANDABSCHNITTE_2014"

    ''' <summary>
    '''     Returns the Item-Name as String (each item should have a unique ItemName). Reserved words are: DEFAULT_USERSPEC, DEFAULT_TORTERIO, DEFAULT_TORTERIO_ADMIN!!
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "DRALAZO-BLK2Polyline%INTERN%"
        End Get
    End Property

    ''' <summary>
    '''     Returns the Item-Description as String. The Description should contain instructions or hints.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return AcScriptItemGroupName & ": " & vbLf & "Tauscht Brandabschnittsgrenzen auf Polys mit Breite um"
        End Get
    End Property

    ''' <summary>
    '''     Returns the Item-Groupname as String.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPEC(LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    '''     Returns a Boolean if the function is activated for Useroutput.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return true
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    ''' <summary>
    '''     The CBox will initialize each function-object only once during runtime. If the binary is called by several users/Add-Ins,
    '''     all Add-Ins are referencing to the same instance of the objects.
    ''' </summary>
    ''' <param name="Path">The path of the compiled binary (CBox1.dll) - binary can be used to load additional assemblies</param>
    ''' <returns>Returns a True / False value</returns>
    ''' <remarks></remarks>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        'Override this function to initiate your assembly / test assemblies / etc.
        Dim _ret As Boolean = False
        Try

            _ret = True
        Catch ex As Exception

        End Try
        Return _ret
    End Function

    ''' <summary>
    '''     Each function has to be implemented through this method. It will be called each time a user
    '''     executes the CBoxScript wherin a calls this instance of class.
    ''' </summary>
    ''' <returns>Returns a True / False value</returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim _ret As Boolean
        Dim _trans As Teigha.DatabaseServices.Transaction = Nothing
        Dim _dLock As Bricscad.ApplicationServices.DocumentLock = Nothing

        Try
            ' All changes run in one transaction. If any step throws, the transaction is disposed
            ' without commit, so no polyline from this run is kept.
            _trans = AcadDoc.Database.TransactionManager.StartTransaction
            _dLock = AcadDoc.LockDocument
            Dim _modelSpace As Teigha.DatabaseServices.BlockTableRecord
            With AcadDoc
                _modelSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(_trans, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
            End With

            ' Fetched once before the loop so every new polyline gets the same LayerId.
            Dim _IDPoly As Teigha.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(_trans, AcadDoc.Database, pPolyLayer, 30, False, 0, ,,,)
            ' Selection is filtered by the block layer name. If the selection is Nothing or empty,
            ' the method goes straight to commit and returns True.
            Dim _selection As Bricscad.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, pBlkLayer, True)
            If _selection IsNot Nothing Then
                If _selection.GetObjectIds.Length > 0 Then
                    For Each Obj As Teigha.DatabaseServices.ObjectId In _selection.GetObjectIds
                        Dim _ent As Teigha.DatabaseServices.Entity = _trans.GetObject(Obj, Teigha.DatabaseServices.OpenMode.ForWrite)
                        ' Entities on the layer that are not block references are left as they
                        ' are.
                        If TypeOf (_ent) Is Teigha.DatabaseServices.BlockReference Then
                            Dim _blRef As Teigha.DatabaseServices.BlockReference = _trans.GetObject(Obj, Teigha.DatabaseServices.OpenMode.ForWrite)
                            Dim _CollExpl As Teigha.DatabaseServices.DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(_trans, AcadDoc.Database, _blRef)
                            ' Only the third exploded entity is used as the boundary line. A block
                            ' that explodes into fewer than three entities, or whose third entity
                            ' is not a Line, throws and rolls back the whole run.
                            Dim _line As Teigha.DatabaseServices.Line = _CollExpl.Item(2)
                            ' Erstelle eine neue Polylinie
                            Dim newpoly As New Teigha.DatabaseServices.Polyline
                            ' Both vertices are inserted at index 0, so the end point becomes
                            ' vertex 0 and the start point vertex 1. A line (0,0)-(5,0) gives the
                            ' polyline (5,0),(0,0).
                            newpoly.AddVertexAt(0, New Teigha.Geometry.Point2d(_line.StartPoint.X, _line.StartPoint.Y), 0, pPolywidth, pPolywidth)
                            newpoly.AddVertexAt(0, New Teigha.Geometry.Point2d(_line.EndPoint.X, _line.EndPoint.Y), 0, pPolywidth, pPolywidth)
                            newpoly.LayerId = _IDPoly

                            ' Polylinie der Zeichnung hinzufügen
                            newpoly.ConstantWidth = pPolywidth
                            ' Append to model space first, then register with the transaction.
                            ' Without AddNewlyCreatedDBObject the new polyline is not managed by
                            ' the transaction.
                            _modelSpace.AppendEntity(newpoly)
                            _trans.AddNewlyCreatedDBObject(newpoly, True)
                            ' Blocktemp löschen
                            For Each part In _CollExpl
                                CType(part, Teigha.DatabaseServices.Entity).Erase()
                            Next

                        End If

                    Next
                End If
            End If


            _trans.Commit()
            _trans.Dispose()

            _dLock.Dispose()
            _ret = True
        Catch ex As Exception
            _trans.Dispose()
            If _dLock IsNot Nothing Then
                _dLock.Dispose()
            End If
            _ret = False
        End Try
        Return _ret
    End Function

    '*****************  Here you can place your custom properties.   -   ADD METHOD AttributeUsage to each property *****************
    <Browsable(True), DisplayName("Polybreite"), Description("Breite der Polylinie"), Category("Function-Details")>
    Public Property TextLFolderayer() As String
        Get
            ' The Double is returned through a String property. A string set here is converted
            ' under the current culture, and a non-numeric string throws.
            Return pPolywidth
        End Get
        Set(value As String)
            pPolywidth = value
        End Set
    End Property
    <Browsable(True), DisplayName("Blocklayer"), Description("Layer auf dem die Blöcke liegen"), Category("Function-Details")>
    Public Property BlkLayer() As String
        Get
            Return pBlkLayer
        End Get
        Set(value As String)
            pBlkLayer = value
        End Set
    End Property
    <Browsable(True), DisplayName("Polylayer"), Description("Layer auf den die Polys gelegt werden"), Category("Function-Details")>
    Public Property PolyLayer() As String
        Get
            Return pPolyLayer
        End Get
        Set(value As String)
            pPolyLayer = value
        End Set
    End Property
End Class
