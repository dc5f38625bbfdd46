' P10: Help > About opens the About box with the program's title, version and logo.
Public Class StartTests

    <Fact>
    Public Sub HelpAboutShowsTitleVersionAndLogo()
        Dim shown As String() = Nothing
        Using form As New FormConnectionManager()
            form.Show()
            ' The tick disposes the timer once the About box is found, so it acts once. The menu
            ' click blocks in the modal box until OK closes it, and the captured values are
            ' checked after the main form is gone.
            Dim timer As New Timer With {.Interval = 300}
            AddHandler timer.Tick,
                Sub()
                    For Each about In Application.OpenForms.OfType(Of FormAbout)()
                        timer.Dispose()
                        shown = {about.LabelTitle.Text, about.LabelVersion.Text, CStr(about.PictureBoxLogo.Image IsNot Nothing)}
                        about.ButtonOK.PerformClick()
                        Exit For
                    Next
                End Sub
            timer.Start()
            form.MenuItemHelpAbout.PerformClick()
        End Using
        Assert.Equal({"ConnectionManager", "Version " & GetType(FormAbout).Assembly.GetName().Version.ToString(), "True"}, shown)
    End Sub

End Class
