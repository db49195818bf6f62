Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>
    ''' Messages of the functions for the user, written to the command line of the active drawing.
    ''' </summary>
    Public Module TORTERIOMessaging

        Public Enum MsgTypes
            All
            ShowAll
        End Enum

        ''' <summary>
        ''' Writes the message, followed by the exception's message when one is given, to the active
        ''' drawing's command line.
        ''' </summary>
        ''' <param name="MsgType">Every type goes to the command line; none shows a dialog.</param>
        ''' <param name="LogToFile">Optional; no caller's value explains it, so it does nothing.</param>
        ''' <param name="Tag">Optional; no caller's value explains it, so it does nothing.</param>
        Public Sub MessageAdd2(ByVal Message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.All, Optional ByVal LogToFile As Boolean = False, Optional ByVal Tag As Object = Nothing)
            Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then
                doc.Editor.WriteMessage(Message & If(ex Is Nothing, "", ": " & ex.Message))
            End If
        End Sub

    End Module

End Namespace
