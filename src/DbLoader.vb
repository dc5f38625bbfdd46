''' <summary>
''' Provides various utility methods for data provider.
''' </summary>
Friend NotInheritable Class DbLoader
    Private Sub New()
    End Sub
    Friend Shared Sub ShowLastMessage(title As String)
        ' Nothing is shown while the last recorded status is Ok, so this can be called after every
        ' operation.
        If LastStatus() <> DbExecuteStatus.Ok Then
            MsgBox(LastMessage(), MsgBoxStyle.Exclamation, title)
        End If
    End Sub

    Friend Shared Function LastMessage() As String
        Return DbLastExecuteStatus.LastMessage
    End Function

    Friend Shared Function LastStatus() As DbExecuteStatus
        Return DbLastExecuteStatus.LastStatus
    End Function

    Friend Shared ReadOnly Property ExecutablePath As String
        Get
            ' The first command-line element is returned as the executable path, in the form given
            ' at launch.
            Return Environment.GetCommandLineArgs()(0)
        End Get
    End Property

    Friend Shared Function TestConnection(connection As DbObjectConnection, force As Boolean, connectionTimeout As Integer) As DbExecuteStatus
        ' If the provider's server has no queries, UnknownProviderName is returned before any
        ' connection is tried. Otherwise the server's database-name query is passed on to the
        ' connection test.
        If connection.Provider.Server.Queries Is Nothing Then Return DbExecuteStatus.UnknownProviderName
        Dim databaseNameQuery = connection.Provider.Server.Queries.GetDatabaseName()
        Return DbSqlConnect.TestConnection(connection.DatabaseProvider, connection.DatabaseConnectionString, connection.Encrypt, connection.Trust,
                                        force, connectionTimeout, databaseNameQuery)

    End Function

    Friend Shared Function LoadDatabases(connection As DbObjectConnection, databaseList As IList(Of String)) As Boolean
        Dim sql As String = connection.Provider.Server.Queries.GetDatabases()
        ' For Azure SQL, a query from the resources replaces the provider's default database-list
        ' query.
        If connection.Provider.Server.ServerType = DbServerType.SqlServer AndAlso connection.IsSqlAzure Then
            sql = My.Resources.SqlGetDatabasesAzure
        End If

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, connection.DatabaseConnectionString, sql, AddressOf DbSqlConnect.DbDataReaderToStringList, databaseList) Then
            ' If the first read fails and its error message mentions sys.databases, the query is
            ' retried once against the sysdatabases name. Any other failure returns False. Both
            ' attempts fill the same list.
            If DbLastExecuteStatus.LastMessage.IndexOf("sys.databases", StringComparison.OrdinalIgnoreCase) > 0 Then
                sql = sql.Replace("sys.databases", "sysdatabases")
                Return DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, connection.DatabaseConnectionString, sql, AddressOf DbSqlConnect.DbDataReaderToStringList, databaseList)
            Else
                Return False
            End If
        End If

        Return True

    End Function
End Class
