''' <summary>
''' Supplies per-server SQL text for two lookups through IDbServerQueries: the name of the current
''' database and the list of databases. Every class returns strings kept in the project resources,
''' so changing a query means editing the resource, not the code. Callers pick the class that
''' matches the server and run the returned text themselves.
''' </summary>
Class DbServerQueriesSqlServer : Implements IDbServerQueries

    Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        ' The text comes from the resource whose prefix matches this class's server; the same
        ' pattern holds for the classes below.
        Return My.Resources.SqlGetDatabaseName
    End Function
    Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.SqlGetDatabases
    End Function

End Class

Class DbServerQueriesSqlServerCE : Implements IDbServerQueries

    Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.SqlCeGetDatabaseName
    End Function
    Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        ' SQL Server CE has no list query here, so callers receive Nothing instead of SQL text and
        ' must handle that case.
        Return Nothing
    End Function

End Class

Class DbServerQueriesOracle : Implements IDbServerQueries

    Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.OraGetDatabaseName
    End Function
    Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        ' As for every class except SQL Server CE, both lookups return resource text.
        Return My.Resources.OraGetDatabases
    End Function

End Class

Class DbServerQueriesDB2 : Implements IDbServerQueries

    Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.Db2GetDatabaseName
    End Function
    Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.Db2GetDatabases
    End Function

End Class

Class DbServerQueriesMySql : Implements IDbServerQueries

    Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.MySqlGetDatabaseName
    End Function
    Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.MySqlGetDatabases
    End Function

End Class

Class DbServerQueriesNuoDB : Implements IDbServerQueries

    Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.NuoDbGetDatabaseName
    End Function
    Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.NuoDbGetDatabases
    End Function

End Class
