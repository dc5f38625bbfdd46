Public Class FormAbout

    Private Sub FormAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocalizationManager.Load(Me)

        PictureBoxLogo.Image = My.Resources.logo_en
        LabelTitle.Text = My.Application.Info.Title
        LabelVersion.Text = LocalizationManager.GetString("Version {0}", My.Application.Info.Version)
        LabelCopyright.Text = My.Application.Info.Copyright
    End Sub

End Class
