' Stand-in for the SQL Server Compact connection and command (Windows-only): they keep the SQL
' Server Compact connection string and hand the work on to a SQLite connection and command on
' the Data Source file (Mono.Data.Sqlite). Password and encryption keys are not applied.
Public NotInheritable Class SqlCeConnection
    Inherits DbConnection

    Private ReadOnly Inner As New SqliteConnection
    Private LocalConnectionString As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' The file of a connection string such as "Data Source='C:\db\a.sdf';LCID=1033".
    ''' </summary>
    Friend Shared Function GetDataSource(ByVal connectionString As String) As String
        Dim builder As New DbConnectionStringBuilder
        builder.ConnectionString = connectionString
        Dim value As Object = Nothing
        builder.TryGetValue("Data Source", value)
        Return CStr(value)
    End Function

    ''' <summary>
    ''' Like the engine, opening does not create a missing file.
    ''' </summary>
    Public Overrides Property ConnectionString As String
        Get
            Return LocalConnectionString
        End Get
        Set(ByVal value As String)
            ' Only Data Source reaches SQLite here. Other keywords, such as LCID or Max Database
            ' Size, are dropped, whereas the real SQL Server Compact connection applies them.
            Inner.ConnectionString = "Data Source=" & GetDataSource(value) & ";FailIfMissing=True"
            LocalConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return String.Empty
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return GetDataSource(LocalConnectionString)
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub Open()
        Inner.Open()
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Inner.ChangeDatabase(databaseName)
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return Inner.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlCeCommand With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private NotInheritable Class SqlCeCommand
        Inherits DbCommand

        Private ReadOnly InnerCommand As New SqliteCommand
        Private LocalConnection As SqlCeConnection

        Public Overrides Property CommandText As String
            Get
                Return InnerCommand.CommandText
            End Get
            Set(ByVal value As String)
                InnerCommand.CommandText = value
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return InnerCommand.CommandTimeout
            End Get
            Set(ByVal value As Integer)
                InnerCommand.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return InnerCommand.CommandType
            End Get
            Set(ByVal value As CommandType)
                InnerCommand.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return LocalConnection
            End Get
            Set(ByVal value As DbConnection)
                LocalConnection = DirectCast(value, SqlCeConnection)
                InnerCommand.Connection = If(LocalConnection Is Nothing, Nothing, LocalConnection.Inner)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return InnerCommand.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return InnerCommand.Transaction
            End Get
            Set(ByVal value As DbTransaction)
                InnerCommand.Transaction = DirectCast(value, SqliteTransaction)
            End Set
        End Property

        Public Overrides Sub Cancel()
            InnerCommand.Cancel()
        End Sub

        Public Overrides Sub Prepare()
            InnerCommand.Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return InnerCommand.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
            Return InnerCommand.ExecuteReader(behavior)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return InnerCommand.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return InnerCommand.ExecuteScalar()
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then InnerCommand.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Class
