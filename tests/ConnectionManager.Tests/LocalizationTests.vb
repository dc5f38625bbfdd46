Imports System.Configuration
Imports System.Globalization
Imports System.Text

' L10 and P11: language files written, read back and applied to forms, strings with arguments,
' the cultures offered, ribbon XML translated, and the main window in the appCulture language.
' LocalizationManager and AppHelp keep shared state, so these tests run apart from the others.
<CollectionDefinition("Language and help", DisableParallelization:=True)>
Public Class LanguageAndHelpCollection
End Class

''' <summary>
''' Tests that read language files first point LocalizationManager.Path at a fresh folder from
''' NewFolder, so only the files that test writes are found. The two appCulture tests put the config
''' file and the Languages folder back in Finally blocks.
''' </summary>
<Collection("Language and help")>
Public Class LocalizationTests

    ''' <summary>
    ''' Each call returns a new empty directory under the temp path, named with a GUID in "N" format
    ''' (32 hex digits, no hyphens), so no two callers share one. It is Friend Shared so
    ''' SqlServerCeTests can put its database files there too.
    ''' </summary>
    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "lang-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub LanguageFileSavedReadBackAndAppliedToForm()
        Dim german As New CultureInfo("de-DE")
        LocalizationManager.Path = NewFolder()
        ' No language file exists yet, so every text stays as designed. The later read of
        ' de_new.txt shows that Save names its output after the culture's two-letter code plus
        ' "_new", not after the "gConnectionManager-" prefix.
        LocalizationManager.Load("gConnectionManager-", german)
        Using about As New FormAbout()
            ' The form is shown before its texts are collected, so Save(about) reads the texts it
            ' displays.
            about.Show()
            LocalizationManager.Save(about)
            ' This registers "Version {0}" so that the argument-less Save writes it beside the
            ' form's entries. Form entries have the shape Form.Control.Property=value, as the
            ' assertion below checks for the OK button.
            LocalizationManager.AddString("Version {0}", "Version {0}")
            LocalizationManager.Save()
        End Using
        Dim lines As String() = File.ReadAllLines(Path.Combine(LocalizationManager.Path, "de_new.txt"))
        Assert.Contains("FormAbout.ButtonOK.Text=OK", lines)

        ' The translator's copy goes under the prefix the program loads.
        File.WriteAllLines(Path.Combine(LocalizationManager.Path, "gConnectionManager-de.txt"),
                           lines.Select(Function(line) line.Replace("=OK", "=Schließen").Replace("=Version {0}", "=Fassung {0}")), Encoding.UTF8)
        LocalizationManager.Load("gConnectionManager-", german)
        Using about As New FormAbout()
            about.Show()
            Assert.Equal("Schließen", about.ButtonOK.Text)
            Assert.Equal("Fassung " & GetType(FormAbout).Assembly.GetName().Version.ToString(), about.LabelVersion.Text)
        End Using

        ' A language without a file gives the designer's text back.
        LocalizationManager.Load("gConnectionManager-", New CultureInfo("fr-FR"))
        ' The folder holds no fr file, so this load must drop the German table loaded before
        ' rather than keep it.
        Using about As New FormAbout()
            about.Show()
            Assert.Equal("OK", about.ButtonOK.Text)
        End Using
    End Sub

    ''' <summary>
    ''' An empty Form subclass gives a bare form whose Name, "Test", becomes the first part of each
    ''' key.
    ''' </summary>
    Private Class ListForm
        Inherits Form
    End Class

    <Fact>
    Public Sub UnnamedColumnHeadersFollowEachLanguage()
        LocalizationManager.Path = NewFolder()
        ' The header is added by its text alone and has no Name, yet both files key it as
        ' ColumnHeaderName, that is "ColumnHeader" followed by its designer text.
        File.WriteAllLines(Path.Combine(LocalizationManager.Path, "T-de.txt"), {"Test.ColumnHeaderName.Text=Name (de)"})
        File.WriteAllLines(Path.Combine(LocalizationManager.Path, "T-fr.txt"), {"Test.ColumnHeaderName.Text=Nom"})
        Using form As New ListForm With {.Name = "Test"}
            Dim list As New ListView()
            list.Columns.Add("Name")
            form.Controls.Add(list)
            ' Each call reapplies a language to the same form, so for fr and en the header already
            ' carries the previous translation. The expected results need the key and the
            ' untranslated text to come from the designer text, with en (no file) giving "Name"
            ' back.
            Dim text = Function(language As String)
                           LocalizationManager.Load("T-", New CultureInfo(language))
                           LocalizationManager.Load(form)
                           Return list.Columns(0).Text
                       End Function
            Assert.Equal("Name (de)", text("de"))
            Assert.Equal("Nom", text("fr"))
            Assert.Equal("Name", text("en"))
        End Using
    End Sub

    <Fact>
    Public Sub LanguageFileLinesAndStringArguments()
        LocalizationManager.Path = NewFolder()
        File.WriteAllLines(Path.Combine(LocalizationManager.Path, "T-de.txt"), {"String.Which=two-letter"})
        ' Loaded as de-AT, the full-name file wins over T-de.txt. A line starting with ";" is
        ' skipped, so "Skipped" returns its own key, and a line with no "=" is ignored. Only the
        ' first "=" splits, so "string.equals=a=b" yields "a=b", which GetString("Equals") finds
        ' in spite of the case. The two characters \r\n become a real line break.
        File.WriteAllLines(Path.Combine(LocalizationManager.Path, "T-de-AT.txt"),
                           {"; comment", ";String.Skipped=no", "no separator", "String.Which=full name", "string.equals=a=b",
                            "String.Lines=one\r\ntwo", "String.Hello {0}=Hallo {0}", "String.Broken=Hallo {0"})
        LocalizationManager.Load("T-", New CultureInfo("de-AT"))
        Assert.Equal("full name", LocalizationManager.GetString("Which"))
        Assert.Equal("a=b", LocalizationManager.GetString("Equals"))
        Assert.Equal("Skipped", LocalizationManager.GetString("Skipped"))
        Assert.Equal("one" & vbCrLf & "two", LocalizationManager.GetString("Lines"))
        Assert.Equal("Hallo Welt", LocalizationManager.GetString("Hello {0}", "Welt"))
        ' "Hallo {0" has no closing brace, so it cannot be formatted. It is expected back as
        ' written, with the argument dropped and no exception.
        Assert.Equal("Hallo {0", LocalizationManager.GetString("Broken", "Welt"))
        ' With no entry and no default, the key itself is the format: "Missing {0}" with 7 gives
        ' "Missing 7".
        Assert.Equal("Missing 7", LocalizationManager.GetString("Missing {0}", 7))

        ' A registered default is used until a language has the string, and the first one stays.
        LocalizationManager.AddString("Added", "first")
        LocalizationManager.AddString("Added", "second")
        ' A default never overrides an entry from the loaded file, as the "Which" check below
        ' shows.
        LocalizationManager.AddString("Which", "default")
        Assert.Equal("first", LocalizationManager.GetString("Added"))
        Assert.Equal("full name", LocalizationManager.GetString("Which"))
        ' There is no T-de-DE.txt, so de-DE falls back to the two-letter file, whose entry beats
        ' the registered "default".
        LocalizationManager.Load("T-", New CultureInfo("de-DE"))
        Assert.Equal("two-letter", LocalizationManager.GetString("Which"))
    End Sub

    <Fact>
    Public Sub AvailableCulturesFollowTheLanguageFiles()
        LocalizationManager.Path = NewFolder()
        ' Only the file names matter. "Other-es.txt" has another prefix, and the expected {"de",
        ' "en"} shows that a full-name file such as fr-FR is not offered while en is listed
        ' without any file.
        For Each name As String In {"T-de.txt", "T-fr-FR.txt", "Other-es.txt"}
            File.WriteAllText(Path.Combine(LocalizationManager.Path, name), "")
        Next
        Dim names As List(Of String) = LocalizationManager.AvailableInterfaceCultures("T-").Select(Function(c) c.Name).ToList()
        Assert.Equal({"de", "en"}, names.OrderBy(Function(n) n))

        ' A valid name gives that culture, an unusable name gives the fallback passed in, and an
        ' empty name with no fallback gives en-US.
        Assert.Equal("pt-BR", LocalizationManager.GetCultureInfoByName("pt-BR", Nothing).Name)
        Assert.Equal("fr-FR", LocalizationManager.GetCultureInfoByName("xx-nonsense", New CultureInfo("fr-FR")).Name)
        Assert.Equal("en-US", LocalizationManager.GetCultureInfoByName("", Nothing).Name)
    End Sub

    <Fact>
    Public Sub RibbonXmlTranslated()
        Const ribbon As String = "<?xml version=""1.0""?><customUI xmlns=""http://schemas.microsoft.com/office/2009/07/customui"" xmlns:x=""ns""><ribbon><tabs>" &
            "<tab idQ=""x:TabData"" label=""Data""><group id=""GroupFile"" label=""File"">" &
            "<button id=""ButtonSave"" label=""Save"" supertip=""Saves the data"" />" &
            "<button id=""ButtonSave2"" label=""Save"" /><button id=""ButtonNew"" label=""New"" />" &
            "</group></tab></tabs></ribbon></customUI>"
        ' ButtonSave2 gets no keys of its own and takes ButtonSave's translation.
        Dim clones As New Dictionary(Of String, String) From {{"ButtonSave2", "ButtonSave"}}
        LocalizationManager.Path = NewFolder()
        LocalizationManager.Load("T-", New CultureInfo("de"))
        ' Each label and supertip becomes a key Ribbon1.<id>.<attribute>, and idQ="x:TabData"
        ' contributes only its local part. The asserted lines follow key order, not document
        ' order, so Save writes its entries sorted.
        LocalizationManager.SaveRibbonXmlTranslation("Ribbon1", ribbon, clones)
        LocalizationManager.Save()
        Dim lines As String() = File.ReadAllLines(Path.Combine(LocalizationManager.Path, "de_new.txt"))
        ' The clone keeps no entry of its own.
        Assert.Equal({"Ribbon1.ButtonNew.label=New", "Ribbon1.ButtonSave.label=Save", "Ribbon1.ButtonSave.supertip=Saves the data",
                      "Ribbon1.GroupFile.label=File", "Ribbon1.TabData.label=Data"}, lines.Where(Function(l) l.StartsWith("Ribbon1.")))

        File.WriteAllLines(Path.Combine(LocalizationManager.Path, "T-de.txt"),
                           {"Ribbon1.ButtonSave.label=Speichern", "Ribbon1.ButtonSave.supertip=Speichert die ""Daten""\r\nsofort", "Ribbon1.TabData.label=Daten"})
        LocalizationManager.Load("T-", New CultureInfo("de"))
        Dim doc As New Xml.XmlDocument()
        ' In document order the labels belong to tab, group, ButtonSave, ButtonSave2 and
        ' ButtonNew. The entries replace the first, the third and, through the clone map, the
        ' fourth label, while the group and ButtonNew keep English.
        doc.LoadXml(LocalizationManager.TranslateRibbonXml("Ribbon1", ribbon, clones))
        Dim labels As List(Of String) = doc.SelectNodes("//@label").Cast(Of Xml.XmlNode)().Select(Function(a) a.Value).ToList()
        Assert.Equal({"Daten", "File", "Speichern", "Speichern", "New"}, labels)
        ' The double quotes in the entry come back as single quotes, and \r\n as CR LF.
        Assert.Equal("Speichert die 'Daten'" & vbCrLf & "sofort", doc.SelectSingleNode("//@supertip").Value)
        ' Without the clone map, an empty XML string is expected to throw ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() LocalizationManager.TranslateRibbonXml("Ribbon1", ""))
    End Sub

    ''' <summary>
    ''' The key is removed before it is added, so it holds only the new value. The returned text is
    ''' the file as it was, or Nothing if there was none. When a test calls this twice, keeping only
    ''' the first result restores the state from before the test.
    ''' </summary>
    Private Shared Function SetAppCulture(value As String) As String
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim saved As String = If(File.Exists(config.FilePath), File.ReadAllText(config.FilePath), Nothing)
        config.AppSettings.Settings.Remove("appCulture")
        config.AppSettings.Settings.Add("appCulture", value)
        config.Save()
        Return saved
    End Function

    Private Shared Sub RestoreAppSettings(saved As String)
        Dim file As String = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath
        If saved Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, saved)
    End Sub

    <Fact>
    Public Sub MainWindowShowsTheLanguageOfAppCulture()
        ' The Languages folder sits beside the assembly that holds FormConnectionManager. CodeBase
        ' is a file URI, so it is turned into a local path first.
        Dim languages As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(FormConnectionManager).Assembly.CodeBase).LocalPath), "Languages")
        Dim file As String = Path.Combine(languages, "gConnectionManager-de.txt")
        Directory.CreateDirectory(languages)
        ' MenuItemEdit has no entry, so it should keep "&Edit". ColumnName shows that properties
        ' other than Text are translated, and String.Unprotected feeds the protection combo's
        ' first item.
        IO.File.WriteAllLines(file, {"FormConnectionManager.MenuItemFile.Text=&Datei", "FormConnectionManager.ColumnName.HeaderText=Name (de)",
                                     "String.Unprotected=Ungeschützt"}, Encoding.UTF8)
        Dim saved As String = SetAppCulture("de-DE")
        Try
            Using form As New FormConnectionManager()
                form.Show()
                Assert.Equal("&Datei", form.MenuItemFile.Text)
                Assert.Equal("Name (de)", form.ColumnName.HeaderText)
                Assert.Equal("Ungeschützt", form.ToolStripComboBoxProtection.Items(0))
                Assert.Equal("&Edit", form.MenuItemEdit.Text)
            End Using
        Finally
            IO.File.Delete(file)
            RestoreAppSettings(saved)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownAppCultureFallsBackToCurrentCulture()
        Dim saved As String = SetAppCulture("xx-nonsense")
        Try
            ' The second check needs GetAppCulture to read the value saved just before, not reuse
            ' an earlier result.
            Assert.Equal(CultureInfo.CurrentCulture, FormConnectionManager.GetAppCulture())
            SetAppCulture("pt-BR")
            Assert.Equal("pt-BR", FormConnectionManager.GetAppCulture().Name)
        Finally
            RestoreAppSettings(saved)
        End Try
    End Sub

End Class
