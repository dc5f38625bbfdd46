' P8 and L8 on the SQL Server Compact stand-in (stubs/System.Data.SqlServerCe, on SQLite): the
' create dialog and DbSqlCeHelper make a database file that the provider then opens.
Public Class SqlServerCeTests

    ' Clicks OK while a timer closes the message box it shows; returns how many were shown.
    Private Shared Function ClickOkClosingMessages(ByVal form As FormCreateSqlServerCeDatabase) As Integer
        ' A WinForms timer ticks only inside a message loop. PerformClick blocks in any modal box
        ' the OK handler shows, and that box's loop lets Tick close and count each modal form
        ' other than the dialog. If no box appears, the click returns before the first 200 ms tick
        ' and Using disposes the timer, so 0 is returned.
        Dim shown As Integer = 0
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                           If open IsNot form AndAlso open.Modal Then shown += 1 : open.Close()
                                       Next
                                   End Sub
            timer.Start()
            form.ButtonOK.PerformClick()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub DialogCreatesDatabaseThatOpens()
        Dim dir As String = LocalizationTests.NewFolder()
        Using form As New FormCreateSqlServerCeDatabase()
            ' The property fills the first password field and only the confirm box is typed, so OK
            ' succeeds only when the two match.
            form.Provider = DbProviders.SqlServerCeNetProvider
            form.InitialDirectory = dir
            form.FileName = "data"
            ' A semicolon and a quote in the password stay inside its value.
            form.Password = "se;cr'et"
            form.Show()
            form.TextBoxConfirmPassword.Text = "se;cr'et"
            form.ButtonOK.Focus()
            Assert.Equal(0, ClickOkClosingMessages(form))
            Assert.Equal(DialogResult.OK, form.DialogResult)
            ' The bare name "data" is expected back as a full path in InitialDirectory with ".sdf"
            ' added.
            Assert.Equal(Path.Combine(dir, "data.sdf"), form.FileName)
            Assert.True(IO.File.Exists(form.FileName))
            Dim encrypt As Boolean = False, trust As Boolean = False
            ' The connection string the dialog built, semicolon and quote included, must open the
            ' new file.
            Assert.Equal(DbExecuteStatus.Ok, DbSqlConnect.TestConnection(form.Provider, form.ConnectionString, encrypt, trust, True, -1,
                                                                         New DbServerQueriesSqlServerCE().GetDatabaseName()))
        End Using
    End Sub

    ' From the wizard's connect page: the new database and its password, typed in the dialog
    ' only, become the connection, the password quoted where it holds a semicolon.
    <Fact>
    Public Sub ConnectPageCreatesDatabaseWithItsPassword()
        Dim file As String = Path.Combine(LocalizationTests.NewFolder(), "made.sdf")
        Using form As New FormConnect()
            ' The file does not exist yet. Create opens the dialog modally, and the tick fills it
            ' in from inside that loop, stopping the timer first so later ticks leave the closed
            ' dialog alone.
            form.ConnectionData.Connection.SetConnectionString("System.Data.SqlServerCe.4.0", "Data Source=" & file)
            form.Show()
            Using timer As New Timer With {.Interval = 200}
                AddHandler timer.Tick, Sub()
                                           For Each dialog In Application.OpenForms.OfType(Of FormCreateSqlServerCeDatabase)().ToList()
                                               timer.Stop()
                                               dialog.Password = "p;w"
                                               dialog.TextBoxPassword.Text = "p;w"
                                               dialog.TextBoxConfirmPassword.Text = "p;w"
                                               dialog.ButtonOK.PerformClick()
                                           Next
                                       End Sub
                timer.Start()
                form.PanelMiddle.Controls.OfType(Of PageConnectDB)().Single().ButtonCreateDatabase.PerformClick()
            End Using
            Assert.True(IO.File.Exists(file))
            ' The password typed only in the dialog reaches the connection. Because it holds a
            ' semicolon, it is wrapped in double quotes at the end of the string.
            Assert.Equal("p;w", form.ConnectionData.Connection.Password)
            Assert.True(form.ButtonFinish.Enabled)
            Assert.EndsWith(";Password=""p;w""", form.ConnectionData.Connection.DatabaseConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub DialogRefusesEmptyNameAndMismatchedPassword()
        Dim dir As String = LocalizationTests.NewFolder()
        Using form As New FormCreateSqlServerCeDatabase()
            form.Provider = DbProviders.SqlServerCeNetProvider
            form.InitialDirectory = dir
            form.Show()
            ' The first click has no file name and shows one message. In the second, the passwords
            ' differ only in case, so the check is case-sensitive; neither click closes the dialog
            ' or writes a file.
            Assert.Equal(1, ClickOkClosingMessages(form))
            form.TextBoxFileName.Text = "data"
            form.FileName = "data"
            form.TextBoxPassword.Text = "secret"
            form.TextBoxConfirmPassword.Text = "Secret"
            Assert.Equal(1, ClickOkClosingMessages(form))
            Assert.NotEqual(DialogResult.OK, form.DialogResult)
            Assert.Empty(Directory.GetFiles(dir))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionStringAddsEncryptionOnlyWithPassword()
        Using form As New FormCreateSqlServerCeDatabase()
            form.FileName = "/db/a.sdf"
            form.Collation = 1033
            ' Without a password no encryption keys appear. The parts run Data Source, LCID, Case
            ' Sensitive, then Encrypt, Encryption mode and Password.
            Assert.Equal("Data Source=/db/a.sdf;LCID=1033;Case Sensitive=False", form.ConnectionString)
            form.Password = "pw"
            form.EncryptionMode = "Platform Default"
            form.IsCaseSensitive = True
            Assert.Equal("Data Source=/db/a.sdf;LCID=1033;Case Sensitive=True;Encrypt=True;Encryption mode=Platform Default;Password=pw", form.ConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub EncryptionThatTheLibraryWritesReadsBack()
        Dim connection As New DbObjectConnection()
        ' The "Encrypt Database" spelling is read as encryption and kept as written in the rebuilt
        ' string.
        connection.SetConnectionString("System.Data.SqlServerCe.4.0", "Data Source=a.sdf;Password=pw;Encrypt Database=True")
        Assert.True(connection.Encrypt)
        Assert.Contains("Encrypt Database=True", connection.DatabaseConnectionString)
    End Sub

    <Fact>
    Public Sub HelperCreatesAndCompactsDatabase()
        Dim file As String = Path.Combine(LocalizationTests.NewFolder(), "helper.sdf")
        ' CreateDatabase and ExecuteEngineCommand report failure by returning False and filling
        ' message, which becomes the assertion text.
        Dim connectionString As String = "Data Source='" & file & "';LCID=1033"
        Dim message As String = Nothing
        Assert.True(DbSqlCeHelper.CreateDatabase("System.Data.SqlServerCe.4.0", connectionString, message), message)
        Assert.True(IO.File.Exists(file))
        Assert.True(DbSqlCeHelper.ExecuteEngineCommand("System.Data.SqlServerCe.4.0", connectionString, "Compact", message), message)
    End Sub

    <Fact>
    Public Sub HelperReportsFailures()
        Dim file As String = Path.Combine(LocalizationTests.NewFolder(), "twice.sdf")
        Dim connectionString As String = "Data Source='" & file & "'"
        Dim message As String = Nothing
        Assert.True(DbSqlCeHelper.CreateDatabase("System.Data.SqlServerCe.4.0", connectionString, message), message)
        Assert.False(DbSqlCeHelper.CreateDatabase("System.Data.SqlServerCe.4.0", connectionString, message))
        Assert.Contains("already exists", message)
        ' Resetting message proves the unknown-provider call filled it itself.
        message = Nothing
        Assert.False(DbSqlCeHelper.CreateDatabase("No.Such.Provider", connectionString, message))
        Assert.False(String.IsNullOrEmpty(message))
    End Sub

End Class
