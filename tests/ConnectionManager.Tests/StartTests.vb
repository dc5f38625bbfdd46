' P1 as far as the start goes, and P10: the main window opens a config file, and the About box
' shows the program's title.
Public Class StartTests

    <Fact>
    Public Sub MainWindowOpensConfigFile()
        Dim file As String = Path.Combine(Path.GetTempPath(), "start-" & Guid.NewGuid().ToString("N") & ".config")
        IO.File.WriteAllText(file, "<?xml version=""1.0""?><configuration><connectionStrings /></configuration>")
        Using form As New FormConnectionManager()
            form.Show()
            form.FileName = file
            form.MenuItemFileReopen.PerformClick()
            Assert.Equal(file, form.ToolStripStatusLabel1.Text)
            Assert.EndsWith(" - " & Path.GetFileName(file), form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AboutBoxShowsTitleAndVersion()
        Using form As New FormAbout()
            form.Show()
            Assert.Equal("ConnectionManager", form.LabelTitle.Text)
            Assert.Contains(GetType(FormAbout).Assembly.GetName().Version.ToString(), form.LabelVersion.Text)
            Assert.NotNull(form.PictureBoxLogo.Image)
        End Using
    End Sub

End Class
