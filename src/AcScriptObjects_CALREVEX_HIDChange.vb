' Reads a semicolon-separated list of attribute replacements and applies each row to the drawing
' file the row names. Rows are processed in order, and consecutive rows for the same path share
' one side database, transaction and model-space record. A drawing is committed, saved over its
' own file and disposed only when the path changes or after the last row, so rows for one drawing
' should be adjacent. Three logs are written next to the application: saved drawings, missing
' drawings, and every input line with the replacement count or error appended.
Imports System.ComponentModel
Imports CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports Bricscad.ApplicationServices
Imports System.IO
Imports Bricscad.EditorInput
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools

<Serializable()>
Public Class AcScriptObjects_CALREVEX_HIDChange
    Inherits CBoxBase

    ''' <summary>
    ''' Default source list, exposed through CSVFile; executeFunction reads this backing field
    ''' directly.
    ''' </summary>
    Private pCSVFile As String = "W:\DEVELOPMENT_DATA\2018\CALREVEX_HID_Umstellung\20181008_CAD_HID_Umstellung.csv"
    ''' <summary>
    ''' One drawing path per line; paths are compared upper-cased, so the exclusion ignores case.
    ''' </summary>
    Private pFiles2ExcludeFile As String = "W:\DEVELOPMENT_DATA\2018\CALREVEX_HID_Umstellung\20181008_CAD_HID_Umstellung.csv"


    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "CALREVEX-HID Change"

        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return AcScriptItemGroupName + ": " + vbCrLf + "Ändert die HID laut einer CSV"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxGroupName_USERSPEC(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;CALREVEX"
        End Get
    End Property

    <Browsable(True), _
   DisplayName("Pfad zur CSV"), _
   Description("Pfad zur CSV)"), _
   Category("Funktion-Details")> _
    Public Property CSVFile As String
        Get
            Return pCSVFile
        End Get
        Set(value As String)
            pCSVFile = value
        End Set
    End Property

    <Browsable(True), _
   DisplayName("Pfad zur exclude-CSV"), _
   Description("Pfad zur exclude-CSV)"), _
   Category("Funktion-Details")> _
    Public Property Files2Excludefile As String
        Get
            Return pFiles2ExcludeFile
        End Get
        Set(value As String)
            pFiles2ExcludeFile = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True; the Try holds only the assignment, so there is no failing path.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean

        initAssembly = False

        Try

            initAssembly = True

        Catch ex As Exception

        End Try

    End Function


    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean

        Dim db As Database = Nothing
        Dim trans As Transaction = Nothing
        Try
            ' Fields used per row: 0 old ID, 1 new ID, 2 drawing path, 3 block name, 5 attribute
            ' tag. A row with fewer than six fields, such as an empty last line, is skipped.
            Dim lines As String() = System.IO.File.ReadAllLines(pCSVFile)

            ' Starts empty, so the first data row with a non-empty path always counts as a path
            ' change and opens its drawing.
            Dim lastpath As String = ""

            ' All three logs are deleted first, so each run's logs hold only that run's results.
            Dim filelog As String = Path.Combine(My.Application.Info.DirectoryPath, "SavedFiles.log")
            Dim fileNF As String = Path.Combine(My.Application.Info.DirectoryPath, "FilesNotfound.log")
            Dim fileChanged As String = Path.Combine(My.Application.Info.DirectoryPath, "ChangedHID.log")

            If File.Exists(filelog) Then
                File.Delete(filelog)
            End If
            If File.Exists(fileNF) Then
                File.Delete(fileNF)
            End If
            If File.Exists(fileChanged) Then
                File.Delete(fileChanged)
            End If

            ' Used as a set of upper-cased excluded paths; the stored values are never read.
            Dim dict As New Dictionary(Of String, String)

            If File.Exists(Files2Excludefile) Then
                Dim lines2ex As String() = System.IO.File.ReadAllLines(pFiles2ExcludeFile)
                For Each ln As String In lines2ex
                    If Not dict.ContainsKey(ln.ToUpper) Then
                        dict.Add(ln.ToUpper, ln.ToUpper)
                    End If
                Next
            End If

            ' Stays Nothing while the current path's drawing is missing, so all of that drawing's
            ' rows are skipped without a result.
            Dim modsp As BlockTableRecord = Nothing

            For i As Integer = 0 To lines.Length - 1
                Dim ln As String = lines(i)
                Dim splitted() As String = ln.Split(";")
                ' The header row is recognised by its first field, and rows too short for index 5
                ' are ignored.
                If splitted(0) = "OLD_HID" OrElse splitted.Length < 6 Then

                Else
                    Dim filepath As String = splitted(2)
                    Dim OldID As String = splitted(0)
                    Dim newID As String = splitted(1)
                    Dim blockname As String = splitted(3)

                    Dim HidTag As String = splitted(5)

                    'Müll überspringen
                    If dict.ContainsKey(filepath.ToUpper) Then
                        Continue For
                    End If

                    ' Example: paths A, A, B, A open A, save it when B starts, then open A again
                    ' from the saved file and save it a second time at the end.
                    If filepath <> lastpath Then
                        lastpath = filepath
                        If Not db Is Nothing Then
                            trans.Commit()
                            trans.Dispose()
                            ' Saves over the file it was read from, in the DWG 2013 format.
                            db.SaveAs(db.Filename, DwgVersion.AC1027)
                            File.AppendAllText(filelog, db.Filename & vbCrLf)
                            db.Dispose()
                        End If

                        If File.Exists(filepath) Then
                            ' A side database with no default drawing and no document, so the file
                            ' is edited without opening it in the editor.
                            db = New Database(False, True)
                            db.ReadDwgFile(filepath, IO.FileShare.ReadWrite, False, "")

                            trans = db.TransactionManager.StartTransaction

                            modsp = getModelSpace(trans, db, OpenMode.ForRead)
                        Else
                            File.AppendAllText(fileNF, (filepath & vbCrLf))
                            modsp = Nothing
                            ' Cleared so the next path change does not try to commit or save a
                            ' drawing that was never opened.
                            db = Nothing
                        End If

                    End If


                    ' The result becomes an extra field on the line: the number of replacements,
                    ' or the exception text if ChangeHid throws.
                    If Not modsp Is Nothing Then
                        Try
                            Dim _count As Integer = ChangeHid(modsp, trans, HidTag, blockname, OldID, newID)
                            ln = ln & ";" & _count.ToString
                        Catch ex As Exception
                            ln = ln & ";" & ex.Message
                        End Try
                        lines(i) = ln
                    End If
                End If
            Next


            ' The last drawing has no following path change, so it is committed and saved here.
            If Not db Is Nothing Then
                trans.Commit()
                trans.Dispose()

                db.SaveAs(db.Filename, DwgVersion.AC1027)
                File.AppendAllText(filelog, db.Filename & vbCrLf)
                db.Dispose()

            End If
            ' Writes every line, including the header and skipped rows, which keep their original
            ' text.
            File.WriteAllLines(fileChanged, lines)


            Return True
        Catch ex As Exception
            ' On any error the open drawing is disposed without commit or save; drawings saved
            ' earlier keep their changes.
            If trans IsNot Nothing Then trans.Dispose()
            If db IsNot Nothing Then db.Dispose()
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Walks every model-space entity and opens it for write, erased ones included. It counts block
    ''' references whose name matches BlName (ignoring case) and whose HidTag attribute equals
    ''' OldHID exactly, and sets that attribute to NewHID. Example: three references of the block
    ''' with values X, X, Y and OldHID X give 2. Errors on one reference are swallowed, so the scan
    ''' continues.
    ''' </summary>
    Private Function ChangeHid(ByVal modsp As BlockTableRecord, ByVal ta As Transaction, ByVal HidTag As String, ByVal BlName As String, ByVal OldHID As String, ByVal NewHID As String) As Integer
        Dim _count As Integer = 0
        For Each id As ObjectId In modsp
            Dim en As Entity = ta.GetObject(id, OpenMode.ForWrite, False, True)

            If TypeOf en Is BlockReference Then
                Dim br As BlockReference = en

                Try
                    If br.Name.ToUpper = BlName.ToUpper Then
                        Dim curAttval As String = BlockRefGetAttValue(ta, br.AttributeCollection, HidTag)
                        If curAttval = OldHID Then
                            BlockRefSetAttValue(ta, br.AttributeCollection, HidTag, NewHID, False, False)
                            _count += 1
                        End If
                    End If


                Catch ex As Exception

                End Try

            End If
        Next

        ChangeHid = _count
    End Function

End Class
