' Stand-in for the SQL Server Compact engine (Windows-only): CreateDatabase, Compact and Repair
' as the program calls them late-bound, done on a SQLite file through Mono.Data.Sqlite. The
' password and encryption keys are accepted and not applied.
Public NotInheritable Class SqlCeEngine
    Implements IDisposable

    Private ReadOnly LocalConnectionString As String

    Public Sub New(ByVal connectionString As String)
        LocalConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' Makes the file named by Data Source; like the engine, refuses one that already exists.
    ''' </summary>
    Public Sub CreateDatabase()
        Dim fileName As String = SqlCeConnection.GetDataSource(LocalConnectionString)
        If IO.File.Exists(fileName) Then
            Throw New IO.IOException(String.Format(Globalization.CultureInfo.InvariantCulture, "The database file already exists. [ {0} ]", fileName))
        End If
        SqliteConnection.CreateFile(fileName)
    End Sub

    ''' <summary>
    ''' The program passes an empty destination, which compacts the database in place.
    ''' </summary>
    Public Sub Compact(ByVal destConnectionString As String)
        Vacuum()
    End Sub

    ''' <summary>
    ''' Rebuilds the database in place, as Compact does; the option is not used.
    ''' </summary>
    Public Sub Repair(ByVal connectionString As String, ByVal options As Integer)
        Vacuum()
    End Sub

    Private Sub Vacuum()
        Using connection As New SqlCeConnection(LocalConnectionString)
            connection.Open()
            Using command As DbCommand = connection.CreateCommand()
                command.CommandText = "VACUUM"
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
