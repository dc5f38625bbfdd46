' P10: Help > About opens the About box with the program's title, version and logo.
Public Class StartTests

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
