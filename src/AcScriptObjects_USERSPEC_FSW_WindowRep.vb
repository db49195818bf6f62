' Realigns the attribute texts of every FENSTERACHSE or TÜRACHSE block reference found through a
' selection helper, so that width and height labels of blocks turned about a quarter or half turn
' read from a fixed direction. The read-only properties describe the item to the CBoxBase host,
' and executeFunction does the work. Every edit runs in one transaction held under a document
' lock, and the transaction is committed only if no exception occurs.
Imports Bricscad.ApplicationServices
Imports Bricscad.ApplicationServices.Core
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Teigha.Runtime

<Serializable()> _
Public Class AcScriptObjects_USERSPEC_FSW_WindowRep
    Inherits CBoxBase



    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "FSW-WindowRep"
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            ' The description is just the group name followed by a colon and a line break.
            Return AcScriptItemGroupName & ": " & vbCrLf
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPEC(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*;"
        End Get
    End Property

    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try

            ' Dieses ACScript-Objekt hat keine Optionen

            ret = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return ret
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim ret As Boolean
        Dim Tr As Transaction = Nothing
        Dim Lock As DocumentLock = Nothing

        Try
            ' The transaction is started before the lock and both are disposed in Finally, so an
            ' exception leaves the transaction uncommitted and its edits are discarded.
            Tr = AcadDoc.Database.TransactionManager.StartTransaction
            Lock = AcadDoc.LockDocument

            Dim oModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Tr, AcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForWrite)

            ' Fensterachsen und Türachsen auslesen
            Dim ssetBlockReferencesPBP As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "FENSTERACHSE,TÜRACHSE", "*", True, False, "")
            ' Objects come back opened for write inside Tr, so attributes can be changed and
            ' committed with the same transaction.
            Dim ColBlockReferences As DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetBlockReferencesPBP, Tr, Teigha.DatabaseServices.OpenMode.ForWrite)

            ' Each selected object is cast to BlockReference, and a failed cast throws into the
            ' Catch, making the whole run return False.
            For Each block_ As BlockReference In ColBlockReferences

                For Each atrID As Teigha.DatabaseServices.ObjectId In block_.AttributeCollection
                    Dim atref As AttributeReference = Tr.GetObject(atrID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    Dim ZentrumText As Teigha.Geometry.Point3d = atref.Position()
                    atref.Normal = Teigha.Geometry.Vector3d.ZAxis
                    ' The block rotation is converted from radians to whole degrees, for example
                    ' π/2 gives 90 and π gives 180, so the ranges below can be tested in degrees.
                    Dim Winkel As Integer = CInt(block_.Rotation * 180 / Math.PI)
                    ' For a rotation of 90, only BREITE or HÖHE attributes take this branch and
                    ' get rotation 0, since π/2 minus π/2 is 0.
                    If Winkel > 70 AndAlso Winkel < 110 AndAlso (atref.Tag.ToUpper = "BREITE" OrElse atref.Tag.ToUpper = "HÖHE") Then
                        atref.HorizontalMode = TextHorizontalMode.TextRight
                        ' With right alignment the alignment point fixes placement, so the old
                        ' position becomes the text's right end.
                        atref.AlignmentPoint = ZentrumText
                        atref.Rotation = block_.Rotation - Math.PI / 2
                    ElseIf Winkel > 160 AndAlso Winkel < 200 AndAlso (atref.Tag.ToUpper = "BREITE" OrElse atref.Tag.ToUpper = "HÖHE") Then
                        atref.HorizontalMode = TextHorizontalMode.TextRight
                        atref.AlignmentPoint = ZentrumText
                        atref.Rotation = block_.Rotation - Math.PI / 2
                    Else
                        ' Every other attribute, including all attributes of blocks outside both
                        ' ranges, keeps its current position.
                        atref.Position = ZentrumText
                    End If
                Next

            Next

            Tr.Commit()
            ret = True


        Catch ex As Exception
            ' A failure anywhere returns False, and nothing is committed.
            ret = False
        Finally
            If Tr IsNot Nothing Then Tr.Dispose()
            If Lock IsNot Nothing Then Lock.Dispose()
        End Try
        Return ret
    End Function


End Class
