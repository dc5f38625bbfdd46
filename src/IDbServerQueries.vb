' Internal contract whose two functions each return a database-related string.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient

Friend Interface IDbServerQueries

    Function GetDatabaseName() As String
    Function GetDatabases() As String

End Interface
