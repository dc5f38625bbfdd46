' P7: the connection wizard against MariaDB (localhost, cmtest / cmtest-pw, database cmtest) and
' the rules it rests on: test statuses, the database list, the MySQL connection string and the
' provider list.
Public Class WizardTests

    Private Const Provider As String = "MySql.Data.MySqlClient"

    ''' <summary>
    ''' An empty database name leaves the connection at server level, which LoadDatabases below
    ''' relies on.
    ''' </summary>
    Private Shared Function MySqlConnection(password As String, database As String) As DbObjectConnection
        Dim connection As New DbObjectConnection()
        connection.SetConnectionString(Provider, "Server=localhost;Database=" & database & ";User ID=cmtest;Password=" & password)
        Return connection
    End Function

    ' Picks MariaDB on a new connection's pages as a user does, up to an enabled Finish.
    Friend Shared Sub ChooseMariaDb(ByVal form As FormConnect)
        Dim providers = form.PanelMiddle.Controls.OfType(Of PageProvider)().Single()
        ' This assumes TableProviders has one row per ProviderList entry in the same order. A
        ' missing provider gives FindIndex -1, and Rows(-1) throws.
        providers.TableProviders.Rows(providers.ProviderList.ToList().FindIndex(Function(p) p.Provider.ProviderName = Provider)).Selected = True
        form.ButtonNext.PerformClick()
        Dim connectPage = form.PanelMiddle.Controls.OfType(Of PageConnectDB)().Single()
        ' Credentials go to both the connection and the text boxes, so they agree before
        ' FillDatabaseList asks the server.
        form.ConnectionData.Connection.UserName = "cmtest"
        form.ConnectionData.Connection.Password = "cmtest-pw"
        connectPage.TextBoxUserName.Text = "cmtest"
        connectPage.TextBoxPassword.Text = "cmtest-pw"
        connectPage.FillDatabaseList()
        connectPage.ComboBoxDatabase.SelectedItem = "cmtest"
        ' Setting SelectedItem from code does not raise SelectionChangeCommitted, which ComboBox
        ' raises only for a user's pick, so the protected handler is invoked by reflection.
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(connectPage.ComboBoxDatabase, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub NewRowGetsMySqlProviderAndConnectionString()
        ' As FormConnectionManager.RunChangeConnectionForm does for a new row.
        Using form As New FormConnect()
            ' Nothing for both gives an empty connection, so the form opens on the provider page.
            form.ConnectionData.Connection.SetConnectionString(Nothing, Nothing)
            form.Show()
            Dim providers = form.PanelMiddle.Controls.OfType(Of PageProvider)().Single()
            Dim connectPage = form.PanelMiddle.Controls.OfType(Of PageConnectDB)().Single()
            Dim row = providers.ProviderList.ToList().FindIndex(Function(p) p.Provider.ProviderName = Provider)
            providers.TableProviders.Rows(row).Selected = True
            form.ButtonNext.PerformClick()
            Assert.True(connectPage.Visible)

            With form.ConnectionData.Connection
                ' Choosing the provider is expected to fill in localhost as the server.
                Assert.Equal("localhost", .Server)
                .UserName = "cmtest"
                .Password = "cmtest-pw"
                connectPage.FillDatabaseList()
                Assert.Contains("cmtest", connectPage.DatabaseList)
                ' The user's pick in the database list.
                connectPage.ComboBoxDatabase.SelectedItem = "cmtest"
                GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(connectPage.ComboBoxDatabase, {EventArgs.Empty})
                Assert.True(form.ButtonFinish.Enabled)
                ' Changing only the connection's password disables Finish at once and leaves the
                ' server's refusal in the status. Restoring the password re-enables Finish.
                .Password = "wrong"
                Assert.False(form.ButtonFinish.Enabled)
                Assert.Contains("Access denied", PageConnectDB.ConnectionStatusMessage())
                .Password = "cmtest-pw"
            End With
            Assert.True(form.ButtonFinish.Enabled)

            Assert.Equal(Provider, form.ConnectionData.Connection.DatabaseProvider.ProviderName)
            ' In this round trip, the built string parsed again under the same provider keeps the
            ' database and still connects.
            Dim saved As New DbObjectConnection()
            saved.SetConnectionString(Provider, form.ConnectionData.Connection.DatabaseConnectionString)
            Assert.Equal("cmtest", saved.Database)
            Assert.Equal(DbExecuteStatus.Ok, DbLoader.TestConnection(saved, True, 5))
        End Using
    End Sub

    <Fact>
    Public Sub ExistingRowOpensOnItsProviderAndFields()
        Using form As New FormConnect()
            form.ConnectionData.Connection.SetConnectionString(Provider, "Server=localhost;Database=cmtest;User ID=cmtest;Password=cmtest-pw")
            form.Show()
            Dim connectPage = form.PanelMiddle.Controls.OfType(Of PageConnectDB)().Single()
            Assert.True(connectPage.Visible)
            Assert.Equal("cmtest", connectPage.TextBoxUserName.Text)
            Assert.Equal("cmtest", connectPage.ComboBoxDatabase.Text)
            Assert.True(form.ButtonFinish.Enabled)
        End Using
    End Sub

    ' P7, P8: under Mono's font scaling the bottom buttons stay below the file row.
    <Fact>
    Public Sub ConnectPageButtonsLeaveTheFileRowFree()
        Using form As New FormConnect()
            form.ConnectionData.Connection.SetConnectionString("System.Data.SqlServerCe.4.0", "Data Source=" & Path.Combine(Path.GetTempPath(), "layout.sdf"))
            form.Show()
            Dim page = form.PanelMiddle.Controls.OfType(Of PageConnectDB)().Single()
            ' The radio button's bounds are relative to PanelDatabaseLabels, so they are shifted
            ' into page coordinates before the comparison.
            Dim fileRadio As Drawing.Rectangle = page.RadioButtonFileName.Bounds
            fileRadio.Offset(page.PanelDatabaseLabels.Location)
            Assert.False(page.ButtonTestConnection.Bounds.IntersectsWith(page.TextBoxFileName.Bounds))
            Assert.False(page.ButtonTestConnection.Bounds.IntersectsWith(fileRadio))
        End Using
    End Sub

    <Fact>
    Public Sub FirstClickOnTheDatabaseArrowListsTheDatabases()
        Using form As New FormConnect()
            form.ConnectionData.Connection.SetConnectionString(Provider, "Server=localhost;User ID=cmtest;Password=cmtest-pw")
            form.Show()
            Dim combo As ComboBox = form.PanelMiddle.Controls.OfType(Of PageConnectDB)().Single().ComboBoxDatabase
            ' A left mouse-down 5 pixels inside the right edge at mid-height hits the arrow, and
            ' the protected OnMouseDown needs reflection. No database is named, so this first
            ' click must fetch the list.
            GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(combo, {New MouseEventArgs(MouseButtons.Left, 1, combo.Width - 5, combo.Height \ 2, 0)})
            Assert.True(combo.DroppedDown)
            Assert.Contains("cmtest", combo.Items.Cast(Of String)())
            combo.DroppedDown = False
        End Using
    End Sub

    <Fact>
    Public Sub TestConnectionReportsTheServersStatus()
        Assert.Equal(DbExecuteStatus.Ok, DbLoader.TestConnection(MySqlConnection("cmtest-pw", "cmtest"), True, 5))

        ' A wrong password maps to LoginNotFound and an unknown database to DatabaseNotFound, with
        ' the server's text kept in LastMessage.
        Assert.Equal(DbExecuteStatus.LoginNotFound, DbLoader.TestConnection(MySqlConnection("wrong", "cmtest"), True, 5))
        Assert.Contains("Access denied", DbLoader.LastMessage())

        Assert.Equal(DbExecuteStatus.DatabaseNotFound, DbLoader.TestConnection(MySqlConnection("cmtest-pw", "no_such_db"), True, 5))
        Assert.Contains("no_such_db", DbLoader.LastMessage())
    End Sub

    <Fact>
    Public Sub LoadDatabasesListsTheServersDatabases()
        Dim list As New List(Of String)
        Assert.True(DbLoader.LoadDatabases(MySqlConnection("cmtest-pw", ""), list))
        Assert.Contains("cmtest", list)
        ' information_schema is expected too, so system databases are not filtered out.
        Assert.Contains("information_schema", list)
    End Sub

    <Fact>
    Public Sub MySqlConnectionStringIsBuiltFromTheFields()
        Dim connection As New DbObjectConnection()
        connection.SetConnectionString(Provider, Nothing)
        connection.Server = "localhost"
        connection.UserName = "cmtest"
        connection.Password = "cmtest-pw"
        connection.Database = "cmtest"
        ' The generic builder parses the string with case-insensitive keys, so no Provider keyword
        ' may appear.
        Dim builder As New Common.DbConnectionStringBuilder() With {.ConnectionString = connection.DatabaseConnectionString}
        Assert.Equal("localhost", builder("Server"))
        Assert.Equal("cmtest", builder("Database"))
        Assert.Equal("cmtest-pw", builder("Password"))
        Assert.False(builder.ContainsKey("Provider"))
    End Sub

    <Fact>
    Public Sub ProviderListHasNetProvidersWithoutOleDb()
        Dim list As New List(Of DbProviderInfo)
        ' LoadProviders fills the list passed in, and no entry may have the OleDb class type.
        FormConnect.LoadProviders(list)
        Dim names = list.Select(Function(p) p.Provider.ProviderName).ToList()
        Assert.Contains(Provider, names)
        Assert.Contains("System.Data.SqlClient", names)
        Assert.DoesNotContain(list, Function(p) p.Provider.ProviderClassType = DbProviderClassType.OleDb)
    End Sub

End Class
