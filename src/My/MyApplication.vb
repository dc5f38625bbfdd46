Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            ' The connection manager window's default instance is the startup form.
            Me.MainForm = Global.ConnectionManager.FormConnectionManager
        End Sub

    End Class

End Namespace
