Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports Bricscad.ApplicationServices
Imports Bricscad.PlottingServices
Imports Bricscad.Runtime
Imports Bricscad.GraphicsInterface
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.BoundaryRepresentation
Imports Teigha.Colors
Imports CBoxToolsCAD
Imports BrxApp = Bricscad.ApplicationServices.Application
Imports BrxDocumentManager = Bricscad.ApplicationServices.DocumentManager
Imports BrxDatabaseManager = Bricscad.DatabaseServices.DatabaseManager
Imports TeighaRXObject = Teigha.Runtime.RXObject
Imports BrxEntityJig = Bricscad.Internal.EntityJig
Imports BrxDefinedJig = Bricscad.Internal.DefinedJig
Imports TeighaDefinedJig = Teigha.Runtime.DefinedJig


''' <summary>
''' Loads every linetype defined in a .lin file into the active document. Names already present are
''' reloaded through the LINETYPE command.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DRALAZO_LinetypeLoad
    Inherits CBoxBase
    ''' <summary>
    ''' The file must be readable at run time. Otherwise the StreamReader throws, which is caught,
    ''' and executeFunction returns False.
    ''' </summary>
    Private pLinetypefile As String = "W:\KUNDEN\RALNOFEN\20140508_Zeichnungsbereinigung\RALNOFENAcad.lin"

    ''' <summary>
    '''     Returns the Item-Name as String (each item should have a unique ItemName). Reserved words are: DEFAULT_USERSPEC, DEFAULT_TORTERIO, DEFAULT_TORTERIO_ADMIN!!
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "DRALAZO-LinetypeLoad%INTERN%"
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
            Return AcScriptItemGroupName & ": " & vbLf & "Lädt alle Linientypen einer Datei"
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
        Catch ex As System.Exception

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
            ' Works on the active document, not on AcadDoc.
            Me.LoadAllLinetypesFromFile(pLinetypefile)
            _ret = True
        Catch ex As System.Exception
            If _trans IsNot Nothing Then
                _trans.Dispose()
            End If
            If _dLock IsNot Nothing Then
                _dLock.Dispose()
            End If
            _ret = False
        End Try
        Return _ret
    End Function
    Public Sub LoadAllLinetypesFromFile(ByVal LineTypeFile As String)
        Dim _Lock As Bricscad.ApplicationServices.DocumentLock
        ' The document lock is held across all loads, and Using releases it even when a load
        ' throws.
        _Lock = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.LockDocument
        Using _Lock
            Dim strReader As StreamReader
            strReader = New StreamReader(LineTypeFile)
            Dim strFileData As String
            strFileData = strReader.ReadToEnd
            strReader.Close()

            Dim LineTypesList As New List(Of String)
            Dim ArrLinetypes() As String
            ' Splitting on both CR and LF with RemoveEmptyEntries means CRLF endings leave no
            ' empty lines.
            ArrLinetypes = strFileData.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For Each entry As String In ArrLinetypes
                LineTypesList.Add(entry)
            Next
            ' Iterating backwards keeps RemoveAt from shifting entries that have not been visited
            ' yet.
            For i = LineTypesList.Count - 1 To 0 Step -1
                ' Lines starting with ";" are comments, and lines starting with "A" are pattern
                ' lines. Only the "*Name,description" header lines remain.
                If LineTypesList(i).StartsWith(";") = True Then
                    LineTypesList.RemoveAt(i)
                ElseIf LineTypesList(i).StartsWith("A") = True Then
                    LineTypesList.RemoveAt(i)
                End If
            Next
            For Each Linetype As String In LineTypesList
                Dim strName As String
                ' The name runs up to the first comma. "*DASHED,Dashed __" gives "DASHED", and
                ' "*X,a,b" gives "X".
                strName = Regex.Match(Linetype, "^\*(?<Name>[^,]*),").Groups("Name").Value
                LoadLinetype(LineTypeFile, strName)
            Next
        End Using
    End Sub
    Public Sub LoadLinetype(ByVal LineStyleFile As String, ByVal LineStyle As String)
        Dim _Document As Bricscad.ApplicationServices.Document =
        Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim _Database As Teigha.DatabaseServices.Database =
        _Document.Database
        ' Each linetype gets its own transaction, so one failed load does not undo the others.
        Using _ActiveTrans As Teigha.DatabaseServices.Transaction = _Database.TransactionManager.StartTransaction()
            Dim linetypeTable As Teigha.DatabaseServices.LinetypeTable
            linetypeTable = _
                TryCast(_ActiveTrans.GetObject _
                    (_Database.LinetypeTableId,
                     Teigha.DatabaseServices.OpenMode.ForRead), _
                    Teigha.DatabaseServices.LinetypeTable)
            If linetypeTable.Has(LineStyle) = False Then
                Try
                    ' Load errors are swallowed, so a name that cannot be loaded is skipped
                    ' silently.
                    _Database.LoadLineTypeFile(LineStyle, LineStyleFile)
                Catch ex As System.Exception

                End Try
            Else
                ForceLinetypeReload(LineStyleFile, LineStyle)
            End If
            _ActiveTrans.Commit()
        End Using
    End Sub
    Public Sub ForceLinetypeReload(ByVal LineStyleFile As String, ByVal LineStyle As String)
        ' FILEDIA is saved and set to 0 so the command reads the file name from the command line
        ' instead of opening a dialog.
        Dim _FileDiaValue As Short = DirectCast(Bricscad.ApplicationServices.Application.GetSystemVariable("FILEDIA"), Short)
        Bricscad.ApplicationServices.Application.SetSystemVariable("FILEDIA", 0)

        Dim _Acadapp As Object = Bricscad.ApplicationServices.Application.AcadApplication
        ' The COM document is reached by late binding through reflection to call SendCommand.
        Dim _Acaddoc As Object = _Acadapp.GetType.InvokeMember("ActiveDocument", Reflection.BindingFlags.GetProperty, Nothing, _Acadapp, Nothing)
        ' Chr(10) acts as Enter. The command takes the name, then the file, then "Yes" to redefine
        ' the existing linetype, and the trailing space ends the command.
        _Acaddoc.GetType.InvokeMember("SendCommand", Reflection.BindingFlags.InvokeMethod, Nothing, _Acaddoc, New Object() {"-linetype Load " & LineStyle & Chr(10) & LineStyleFile & Chr(10) & "Yes" & Chr(10) & " "})
        ' The user's FILEDIA setting is restored after the command is sent.
        Bricscad.ApplicationServices.Application.SetSystemVariable("FILEDIA", _FileDiaValue)
    End Sub
    '*****************  Here you can place your custom properties.   -   ADD METHOD AttributeUsage to each property *****************
    <Browsable(True), DisplayName("Dateiname"), Description(".lin File"), Category("Function-Details")>
    Public Property Linetypefile() As String
        Get
            Return pLinetypefile
        End Get
        Set(value As String)
            pLinetypefile = value
        End Set
    End Property

End Class
