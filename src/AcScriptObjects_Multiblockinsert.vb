' Inserts drawing files from a folder into the current drawing as block references at the origin,
' all on one layer. Only files named after the current drawing followed by an underscore are
' taken. Each reference can be exploded into model space. Everything runs in one transaction under
' a document lock, and an optional purge runs through the COM document after the commit.
Imports System.ComponentModel
Imports CBoxToolsCAD.CBoxConstants
Imports TORTERIO.TORTERIOAcadConn
Imports Bricscad.ApplicationServices
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools

<Serializable()>
Public Class AcScriptObjects_Multiblockinsert
    Inherits CBoxBase

    ''' <summary>
    ''' Default source folder, exposed through TextLFolderayer.
    ''' </summary>
    Private pFolder As String = "W:\KUNDEN\RALNOFEN\1013120_Gesamtplaene\B1 Bauteilpläne\"
    Private pLayername As String = "0"
    ''' <summary>
    ''' When True, each inserted reference is replaced by its exploded entities.
    ''' </summary>
    Private pdoExplode As Boolean = True
    Private pdoPurge As Boolean = True
    Private pdwgfilter As String = ""

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Multi-Blockinsert%INTERN%"


        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return AcScriptItemGroupName + ": " + vbCrLf + "Fügt alle dwgs eines Ornders als Blöcke in die aktuelle Zeichnung ein"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxGroupName_ISHWELDEZA(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property


    <Browsable(True), _
DisplayName("Ordnername"), _
Description("Ordner in dem die dwgs liegen"), _
Category("Function-Details")> _
    Public Property TextLFolderayer() As String
        Get
            Return pFolder
        End Get
        Set(value As String)
            pFolder = value
        End Set
    End Property

    <Browsable(True), _
  DisplayName("Layername"), _
  Description("Layer auf den die Blöcke gelegt werden"), _
  Category("Function-Details")> _
    Public Property Layername() As String
        Get
            Return pLayername
        End Get
        Set(value As String)
            pLayername = value
        End Set
    End Property
    <Browsable(True), _
DisplayName("Blöcke sprengen"), _
Description("Sollen die Blöcke nach dem einfügen gesprengt werden?"), _
Category("Function-Details")> _
    Public Property DoExplode() As Boolean
        Get
            Return pdoExplode
        End Get
        Set(value As Boolean)
            pdoExplode = value
        End Set
    End Property
    <Browsable(True), _
DisplayName("Bereinigen"), _
Description("Bereinigung am Ende durchführen"), _
Category("Function-Details")> _
    Public Property doPurge() As Boolean
        Get
            Return pdoPurge
        End Get
        Set(value As Boolean)
            pdoPurge = value
        End Set
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean


        initAssembly = False

        Try

            initAssembly = True

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Returns True once the transaction is committed. A failure to insert one file is only
    ''' reported, while any other exception returns False with nothing committed.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean


        Dim ta As Transaction = Nothing
        Dim dl As DocumentLock = Nothing
        Try
            ta = AcadDoc.Database.TransactionManager.StartTransaction

            dl = AcadDoc.LockDocument


            Dim modsp As BlockTableRecord = getModelSpace(ta, AcadDoc.Database, OpenMode.ForWrite)

            ' The layer id is applied to every inserted reference.
            Dim lid As ObjectId = createLayer(ta, AcadDoc.Database, pLayername, False)

            If IO.Directory.Exists(pFolder) Then
                ' Example: for a current drawing Plan.dwg the pattern is Plan_*.dwg, which matches
                ' Plan_EG.dwg but not Plan.dwg itself.
                Dim dwgs As String() = IO.Directory.GetFiles(pFolder, IO.Path.GetFileNameWithoutExtension(AcadDoc.Name) + "_*.dwg")
                For Each dwg As String In dwgs
                    ' Each file has its own Try, so one failed insert is reported in the editor
                    ' and the loop goes on.
                    Try
                        Dim id As ObjectId = BlockRefInsert(ta, modsp, dwg, Point3d.Origin, lid, New Scale3d(1, 1, 1), 0, True, TORTERIOMessaging.MsgTypes.All)

                        Dim tmpbr As BlockReference = ta.GetObject(id, OpenMode.ForWrite)
                        If pdoExplode Then
                            ' Copies the block's entities into model space; erasing the reference
                            ' then leaves only those copies, while the block definition stays
                            ' until a purge.
                            tmpbr.ExplodeToOwnerSpace()
                            tmpbr.Erase()
                        End If

                        AcadDoc.Editor.WriteMessage(dwg + " finished")
                    Catch ex As Exception
                        AcadDoc.Editor.WriteMessage("Fehler beim Einfügen von dwg: " & dwg & ex.Message)

                    End Try
                Next

            End If

            ' Committed before the purge so the purge works on the inserted and exploded content.
            ta.Commit()
            ta.Dispose()

            If pdoPurge Then
                ' Purge runs through the COM document once the inserts are committed.
                CType(getAcadDocCOM(AcadDoc, False), BricscadApp.IAcadDocument).PurgeAll()
            End If
            dl.Dispose()
            Return True
        Catch ex As Exception
            ' The lock is released on failure too, and nothing from the transaction is committed.
            ta.Dispose()
            If Not dl Is Nothing Then
                dl.Dispose()
            End If
            Return False
        End Try


    End Function


End Class
