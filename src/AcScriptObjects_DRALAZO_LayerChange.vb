Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Sets colour and linetype on one layer, then sets every entity on that layer to ByLayer so it
''' follows the new layer settings.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DRALAZO_LayerChange
    Inherits CBoxBase
    Private pLayerName As String = "Brandschnitte BRS Plan"
    Private pColorIndex As Integer = 30
    ''' <summary>
    ''' Looked up in the drawing's linetype table exactly as written.
    ''' </summary>
    Private pLinetypename As String = "Continuous"

    ''' <summary>
    '''     Returns the Item-Name as String (each item should have a unique ItemName). Reserved words are: DEFAULT_USERSPEC, DEFAULT_TORTERIO, DEFAULT_TORTERIO_ADMIN!!
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "DRALAZO-Layer ändern%INTERN%"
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
            Return AcScriptItemGroupName & ": " & vbLf & "Ändert Eigenschaften eines Layers und setzt die Objekteigenschaften auf VonLayer"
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
            _trans = AcadDoc.Database.TransactionManager.StartTransaction
            _dLock = AcadDoc.LockDocument
            Dim _modelSpace As Teigha.DatabaseServices.BlockTableRecord
            With AcadDoc
                _modelSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(_trans, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)
            End With
            ' If the layer is not found, nothing is changed and the method still returns True.
            Dim _layer As Teigha.DatabaseServices.LayerTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getLayerDef(_trans, AcadDoc.Database, pLayerName, Teigha.DatabaseServices.OpenMode.ForWrite)
            If _layer IsNot Nothing Then
                ' The Integer is passed through Short.Parse after string conversion. A value
                ' outside the Short range throws and rolls everything back.
                _layer.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, Short.Parse(pColorIndex))
                ' Opened read-only because only the ObjectId is needed. If the linetype cannot be
                ' resolved, the run fails and the colour change is rolled back too.
                Dim _ltype As Teigha.DatabaseServices.LinetypeTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getLinetypeDef(_trans, AcadDoc.Database, pLinetypename, Teigha.DatabaseServices.OpenMode.ForRead)
                _layer.LinetypeObjectId = _ltype.ObjectId
                Dim _selection As Bricscad.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, pLayerName)
                ' Opened for write because colour and linetype of each entity are overwritten.
                Dim _collection As Teigha.DatabaseServices.DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(_selection, _trans, Teigha.DatabaseServices.OpenMode.ForWrite)
                For Each _ent As Teigha.DatabaseServices.Entity In _collection
                    ' 256 is the ACI code for ByLayer, so the entity shows the layer colour set
                    ' above.
                    _ent.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, CType(256, Short))
                    _ent.Linetype = "ByLayer"
                Next
            End If

            _trans.Commit()
            _trans.Dispose()

            _dLock.Dispose()
            _ret = True
        Catch ex As Exception
            ' Disposing the uncommitted transaction discards both the layer change and the entity
            ' changes.
            _trans.Dispose()
            If _dLock IsNot Nothing Then
                _dLock.Dispose()
            End If
            _ret = False
        End Try
        Return _ret
    End Function

    '*****************  Here you can place your custom properties.   -   ADD METHOD AttributeUsage to each property *****************
    <Browsable(True), DisplayName("Layername"), Description("zu ändernder Layer"), Category("Function-Details")>
    Public Property LayerName() As String
        Get
            Return pLayerName
        End Get
        Set(value As String)
            pLayerName = value
        End Set
    End Property
    <Browsable(True), DisplayName("Colorindex"), Description("Indexfarbe des Layers"), Category("Function-Details")>
    Public Property Colorindex() As String
        Get
            Return pColorIndex
        End Get
        Set(value As String)
            ' CInt throws on a non-numeric string. The getter returns the stored Integer as a
            ' string.
            pColorIndex = CInt(value)
        End Set
    End Property
    <Browsable(True), DisplayName("Linetypename"), Description("Linientyp"), Category("Function-Details")>
    Public Property Linetypename() As String
        Get
            Return pLinetypename
        End Get
        Set(value As String)
            pLinetypename = value
        End Set
    End Property
End Class
