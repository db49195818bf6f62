''' <summary>
''' Base of every function of the add-in. The host creates each function object once, calls
''' initAssembly with the path of this DLL, shows the Browsable properties for editing and calls
''' executeFunction with the drawing when a script names the function.
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase

    ''' <summary>Unique name of the function; "%INTERN%" marks functions for internal use.</summary>
    Public MustOverride ReadOnly Property AcScriptItemName As String
    Public MustOverride ReadOnly Property AcScriptItemDescription As String
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String
    Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
    ''' <summary>Company filters (";"-separated, "*" wildcards) the function is meant for.</summary>
    Public MustOverride ReadOnly Property ModuleLimitedToCompanies As String
    Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
    Public MustOverride Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

    ''' <summary>The name shown to the user: AcScriptItemName without the "%INTERN%" mark.</summary>
    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return AcScriptItemName.Replace("%INTERN%", "")
        End Get
    End Property

    Public Overridable Function AcScriptItemDescriptionsLong() As String
        Return AcScriptItemDescription
    End Function

    Public Overridable ReadOnly Property DateFunctionIntroduction As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>Name of the registered application whose activation the licence server checks.</summary>
    Public Overridable ReadOnly Property TORTERIORegAppName As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property TORTERIORegAppID As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>"DE" or "EN", from the user's UI culture; every language but German gives English.</summary>
    Public Shared ReadOnly Property LanguageCodeShort As String
        Get
            If Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper = "DE" Then
                Return "DE"
            Else
                Return "EN"
            End If
        End Get
    End Property

    ''' <summary>Index into the language arrays of CBoxConstants: 0 German, 1 English.</summary>
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            If LanguageCodeShort = "DE" Then
                Return 0
            Else
                Return 1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Asks the licence server whether TORTERIORegAppName and TORTERIORegAppID are activated for the
    ''' assembly. No answer counts as a refusal.
    ''' </summary>
    Public Function IsActivated(ByVal CallingAssembly As Reflection.Assembly) As Boolean
        Try
            Return LicenceServer.LicenceServerClient.RequestActivation(TORTERIORegAppName, TORTERIORegAppID, CallingAssembly.GetName.Name)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
