''' <summary>
''' Runs queries against the floor-code database. It connects through OLE DB with the connection
''' string it is given, unless the application's configuration holds a connection string named
''' WeldezaOleDb; then it opens that one through the provider factory that the setting names.
''' </summary>
Public Class WeldezaOleDb

    Private ReadOnly pConnectionString As String

    Public Sub New(ByVal ConnectionString As String)
        pConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' The connection string of that name in this DLL's own configuration (TORTERIOCBox.dll.config
    ''' beside the DLL, made from src/app.config).
    ''' </summary>
    Public Shared Function ConfiguredConnectionString(ByVal Name As String) As String
        Return Configuration.ConfigurationManager.OpenExeConfiguration(GetType(WeldezaOleDb).Assembly.Location).ConnectionStrings.ConnectionStrings(Name).ConnectionString
    End Function

    ''' <summary>Fills a DataTable with the rows of the query.</summary>
    Public Function RunQuery(ByVal Sql As String) As DataTable
        Dim Tab As New DataTable
        Dim Setting As Configuration.ConnectionStringSettings = Configuration.ConfigurationManager.ConnectionStrings("WeldezaOleDb")
        Dim Con As Common.DbConnection
        If Setting Is Nothing Then
            Con = New OleDb.OleDbConnection(pConnectionString)
        Else
            Con = Common.DbProviderFactories.GetFactory(Setting.ProviderName).CreateConnection
            Con.ConnectionString = Setting.ConnectionString
        End If
        Try
            Con.Open()
            Using Cmd As Common.DbCommand = Con.CreateCommand
                Cmd.CommandText = Sql
                Using Reader As Common.DbDataReader = Cmd.ExecuteReader
                    Tab.Load(Reader)
                End Using
            End Using
        Finally
            Con.Dispose()
        End Try
        Return Tab
    End Function

End Class
