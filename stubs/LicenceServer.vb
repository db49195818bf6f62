' Stand-in of the licence server that activates the add-in's modules. The real server can't be had
' here, so this stand-in always refuses: no key, setting or date makes it answer otherwise.
Namespace LicenceServer

    Public NotInheritable Class LicenceServerClient
        ''' <summary>Asks whether the registered application is activated for the assembly; always No.</summary>
        Public Shared Function RequestActivation(regAppName As String, regAppId As String, assemblyName As String) As Boolean
            Return False
        End Function
    End Class

End Namespace
