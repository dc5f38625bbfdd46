' The rules under P1 and P3: both sections read and written back, edits, renames, deletes, rows
' moved between the sections, the empty disabled section removed, and new names.
Public Class ConnectionConfigurationTests

    ''' <summary>
    ''' Two enabled rows and one disabled row. The disabled section is declared as a second
    ''' ConnectionStringsSection, so it is read like connectionStrings.
    ''' </summary>
    Friend Const Sample As String = "<?xml version=""1.0""?><configuration><configSections>" &
        "<section name=""disabledConnectionStrings"" type=""System.Configuration.ConnectionStringsSection, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"" />" &
        "</configSections><connectionStrings>" &
        "<add name=""Main"" connectionString=""Server=a"" providerName=""System.Data.SqlClient"" />" &
        "<add name=""Lite"" connectionString=""Data Source=b.db"" providerName=""Mono.Data.Sqlite"" />" &
        "</connectionStrings><disabledConnectionStrings>" &
        "<add name=""Old"" connectionString=""Server=c"" providerName=""System.Data.SqlClient"" />" &
        "</disabledConnectionStrings></configuration>"

    Friend Shared Function NewFile(ByVal text As String) As String
        ' A fresh GUID in "N" form (32 hex digits) gives each test its own file.
        Dim file As String = Path.Combine(Path.GetTempPath(), "cc-" & Guid.NewGuid().ToString("N") & ".config")
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    ' Rows as "Enabled Name ProviderName ConnectionString", in table order.
    Friend Shared Function Rows(ByVal dt As DataTable) As String()
        ' Select() with no filter skips rows marked deleted.
        Return dt.Select().Select(Function(r) String.Join(" ", r("Enabled"), r("Name"), r("ProviderName"), r("ConnectionString"))).ToArray()
    End Function

    Private Shared Function Open(ByVal file As String) As DataTable
        Dim dt As New DataTable()
        ' Seeded with "Stale" so the assertion below proves OpenConfiguration sets the provider to
        ' Nothing.
        Dim provider As String = "Stale"
        ConnectionConfiguration.OpenConfiguration(file, dt, provider)
        Assert.Null(provider)
        Return dt
    End Function

    <Fact>
    Public Sub OpenListsBothSectionsOfTheFileButNotMachineConfig()
        Dim dt As DataTable = Open(NewFile(Sample))
        ' Enabled rows come first, then disabled ones, in file order. Entries such as
        ' LocalSqlServer from machine.config are not listed.
        Assert.Equal({"True Main System.Data.SqlClient Server=a", "True Lite Mono.Data.Sqlite Data Source=b.db",
                      "False Old System.Data.SqlClient Server=c"}, Rows(dt))
        ' A freshly loaded table holds no changes, so any later change is an edit.
        Assert.Null(dt.GetChanges())
    End Sub

    <Fact>
    Public Sub SaveWritesEditsRenamesDeletesMovesAndNewRows()
        Dim file As String = NewFile(Sample)
        Dim dt As DataTable = Open(file)
        dt.Rows(0)("ConnectionString") = "Server=z"
        dt.Rows(1)("Name") = "Lite2"
        dt.Rows(2)("Enabled") = True
        ' The first column gets Nothing, ahead of Enabled, Name, ProviderName and
        ' ConnectionString.
        dt.Rows.Add(Nothing, False, "New1", "System.Data.Odbc", "Dsn=x")
        Dim provider As String = Nothing
        ConnectionConfiguration.SaveConfiguration(file, dt, provider)

        ' Re-enabled Old moves into the enabled list after Lite2, and the new disabled row joins
        ' the disabled section.
        Assert.Equal({"True Main System.Data.SqlClient Server=z", "True Lite2 Mono.Data.Sqlite Data Source=b.db",
                      "True Old System.Data.SqlClient Server=c", "False New1 System.Data.Odbc Dsn=x"}, Rows(Open(file)))
        ' Inherited machine entries are not written into the file.
        Assert.DoesNotContain("LocalSqlServer", IO.File.ReadAllText(file))

        ' Delete only marks a loaded row, so it stays in Rows and the indexes 1 and 3 below still
        ' point to Lite2 and New1.
        dt.Rows(0).Delete()
        dt.Rows(3)("Enabled") = True
        dt.Rows(1)("Enabled") = False
        ConnectionConfiguration.SaveConfiguration(file, dt, provider)
        Assert.Equal({"True Old System.Data.SqlClient Server=c", "True New1 System.Data.Odbc Dsn=x",
                      "False Lite2 Mono.Data.Sqlite Data Source=b.db"}, Rows(Open(file)))
    End Sub

    <Fact>
    Public Sub SaveRemovesTheEmptyDisabledSectionAndAddsItWhenNeeded()
        Dim file As String = NewFile(Sample)
        Dim dt As DataTable = Open(file)
        dt.Rows(2)("Enabled") = True
        ConnectionConfiguration.SaveConfiguration(file, dt, Nothing)
        ' Moving the only disabled row out empties the section, so its element is removed.
        Assert.DoesNotContain("<disabledConnectionStrings", IO.File.ReadAllText(file))

        ' This file has neither configSections nor a disabled section, so disabling A must add
        ' both.
        file = NewFile("<?xml version=""1.0""?><configuration><connectionStrings><add name=""A"" connectionString=""x=1"" providerName=""System.Data.Odbc"" /></connectionStrings></configuration>")
        dt = Open(file)
        dt.Rows(0)("Enabled") = False
        ConnectionConfiguration.SaveConfiguration(file, dt, Nothing)
        Assert.Equal({"False A System.Data.Odbc x=1"}, Rows(Open(file)))
    End Sub

    <Fact>
    Public Sub GetNewNameTakesTheFirstFreeNumber()
        Dim dt As DataTable = Open(NewFile(Sample))
        Assert.Equal("New1", ConnectionConfiguration.GetNewName(dt, "Name", "New"))
        dt.Rows(0)("Name") = "New1"
        dt.Rows(1)("Name") = "New3"
        ' With New1 and New3 taken, the first free number is 2, not the highest plus one.
        Assert.Equal("New2", ConnectionConfiguration.GetNewName(dt, "Name", "New"))
    End Sub

End Class
