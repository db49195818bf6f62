Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Extends polylines on the layer with the far end point of other polylines that share an end point
''' with them, and erases those other polylines.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DRALAZO_CombinePolys
    Inherits CBoxBase
    Private pPolyLayer As String = "BRANDABSCHNITTE_2014"

    ''' <summary>
    '''     Returns the Item-Name as String (each item should have a unique ItemName). Reserved words are: DEFAULT_USERSPEC, DEFAULT_TORTERIO, DEFAULT_TORTERIO_ADMIN!!
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "DRALAZO-CombinePolys%INTERN%"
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
            Return AcScriptItemGroupName & ": " & vbLf & "Verbindet Polys soweit möglich"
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
            Dim _selection As Bricscad.EditorInput.SelectionSet
            _selection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, pPolyLayer, True)
            If _selection IsNot Nothing Then
                If _selection.GetObjectIds.Length > 0 Then
                    Dim Coll As Teigha.DatabaseServices.DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(_selection, _trans, Teigha.DatabaseServices.OpenMode.ForWrite)
                    Do Until Coll.Count <= 0
                        ' The entry is cast to Polyline. Any other entity type on the layer throws
                        ' and rolls back the whole run.
                        Dim Polyglob As Teigha.DatabaseServices.Polyline = Coll.Item(0)
                        ' An entry erased in an earlier pass has already been merged into another
                        ' polyline, so it is not used as a reference.
                        If Polyglob.IsErased = True Then GoTo _jump
                        ' Each candidate is checked once, in collection order. A segment that only
                        ' touches an end created later in this pass is not joined.
                        For i As Integer = 1 To Coll.Count - 1
                            Dim Polycheck As Teigha.DatabaseServices.Polyline = Coll.Item(i)

                            ' Start meets start: the candidate's other point is prepended. For
                            ' example, reference (0,0)-(5,0) and candidate (0,0)-(0,3) become
                            ' (0,3),(0,0),(5,0).
                            If Not Polycheck.IsErased AndAlso Polyglob.GetPoint2dAt(0) = Polycheck.GetPoint2dAt(0) Then
                                ' Only candidate vertices 0 and 1 are read, so candidates are
                                ' expected to be two-vertex polylines like those made by the block
                                ' conversion. New vertices take the reference's constant width.
                                Polyglob.AddVertexAt(0, Polycheck.GetPoint2dAt(1), 0, Polyglob.ConstantWidth, Polyglob.ConstantWidth)
                                Polycheck.Erase()
                            End If
                            If Not Polycheck.IsErased AndAlso Polyglob.GetPoint2dAt(0) = Polycheck.GetPoint2dAt(1) Then
                                Polyglob.AddVertexAt(0, Polycheck.GetPoint2dAt(0), 0, Polyglob.ConstantWidth, Polyglob.ConstantWidth)
                                Polycheck.Erase()
                            End If

                            ' The last index is read again here because the checks above may
                            ' already have added a vertex.
                            If Not Polycheck.IsErased AndAlso Polyglob.GetPoint2dAt(Polyglob.NumberOfVertices - 1) = Polycheck.GetPoint2dAt(0) Then
                                ' Inserting at index NumberOfVertices appends after the current
                                ' last vertex.
                                Polyglob.AddVertexAt(Polyglob.NumberOfVertices, Polycheck.GetPoint2dAt(1), 0, Polyglob.ConstantWidth, Polyglob.ConstantWidth)
                                Polycheck.Erase()
                            End If
                            If Not Polycheck.IsErased AndAlso Polyglob.GetPoint2dAt(Polyglob.NumberOfVertices - 1) = Polycheck.GetPoint2dAt(1) Then
                                Polyglob.AddVertexAt(Polyglob.NumberOfVertices, Polycheck.GetPoint2dAt(0), 0, Polyglob.ConstantWidth, Polyglob.ConstantWidth)
                                Polycheck.Erase()
                            End If
                        Next

_jump:
                        Coll.RemoveAt(0)
                    Loop

                End If
            End If
            ' All extensions and erasures are kept together only if the run reaches this point.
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
