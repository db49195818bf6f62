Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Erases polylines on the layer that repeat an earlier one with the same two vertices, in the same
''' or reversed order.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DRALAZO_KilldoublePoly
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
            Return "DRALAZO-KilDoublePoly%INTERN%"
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
            Return AcScriptItemGroupName & ": " & vbLf & "Bereinigt doppelte Polys"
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
                    ' Opened for write because duplicates are erased in place.
                    Dim Coll As Teigha.DatabaseServices.DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(_selection, _trans, Teigha.DatabaseServices.OpenMode.ForWrite)
                    ' Each pass takes the head as reference and compares it with every later
                    ' entry, then drops the head. With 4 polylines this makes 3+2+1 = 6
                    ' comparisons.
                    Do Until Coll.Count <= 0
                        ' The entry is cast to Polyline. Any other entity type on the layer throws
                        ' and rolls back all erasures.
                        Dim Polyglob As Teigha.DatabaseServices.Polyline = Coll(0)
                        ' An entry already erased as a duplicate is not used as a reference,
                        ' because the kept earlier copy has already been compared with the same
                        ' later entries.
                        If Polyglob.IsErased = True Then GoTo _jump
                        For i As Integer = 1 To Coll.Count - 1
                            Dim Duplicate As Boolean = False
                            Dim Polycheck As Teigha.DatabaseServices.Polyline = Coll(i)


                            If Polyglob.NumberOfVertices = Polycheck.NumberOfVertices Then
                                ' Only two-vertex polylines are compared. Polylines with more
                                ' vertices are never treated as duplicates, even when their vertex
                                ' counts match.
                                If Polyglob.NumberOfVertices = 2 Then
                                    If Polyglob.GetPoint2dAt(0) = Polycheck.GetPoint2dAt(0) AndAlso Polyglob.GetPoint2dAt(1) = Polycheck.GetPoint2dAt(1) Then
                                        Duplicate = True
                                    End If
                                    ' Reversed order: A-B and B-A count as the same segment.
                                    If Polyglob.GetPoint2dAt(1) = Polycheck.GetPoint2dAt(0) AndAlso Polyglob.GetPoint2dAt(0) = Polycheck.GetPoint2dAt(1) Then
                                        Duplicate = True
                                    End If
                                    If Duplicate = True Then
                                        ' The later entry is erased and the earlier one in the
                                        ' collection stays. Width and other properties are not
                                        ' compared.
                                        Polycheck.Erase()
                                    End If

                                End If
                            End If
                        Next

_jump:
                        ' The head is removed whether or not it was skipped, so the loop ends
                        ' after Count passes.
                        Coll.RemoveAt(0)
                    Loop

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
