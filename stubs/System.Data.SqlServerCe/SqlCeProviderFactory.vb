' Stand-in for the SQL Server Compact provider factory (Windows-only): its connections are
' SQLite databases through Mono.Data.Sqlite. Only what the program calls is here.
Public NotInheritable Class SqlCeProviderFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlCeProviderFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlCeConnection
    End Function

End Class
