' Checks whether the process runs elevated, tests whether a file can be opened for writing without
' elevation, and relaunches the executable through the shell "runas" verb. RestartAsAdmin starts
' the elevated copy and then calls Application.Exit, so only the new instance goes on.
Imports System.Security.Principal
Imports System.ComponentModel

Friend NotInheritable Class AdminHelper
    Private Sub New()  ' no instantiation allowed.
    End Sub

    Friend Shared Function IsRunAsAdmin() As Boolean
        Dim principal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Friend Shared Function IsAdminRequired(fileName As String) As Boolean
        ' A missing file returns False, so no elevation is asked for just because a file does not
        ' exist yet.
        If Not IO.File.Exists(fileName) Then Return False

        Dim fs As IO.FileStream = Nothing

        Try
            ' Opening the file for read and write is the probe itself. Each caught failure, such
            ' as a locked file, denied access or a bad path, falls through to return True. The
            ' Finally block closes the handle when the open succeeds.
            fs = IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
            Return False
        Catch ex As ArgumentException
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        Catch ex As NotSupportedException
        Finally
            If fs IsNot Nothing Then fs.Close()
        End Try

        Return True
    End Function

    Friend Shared Function RestartAsAdmin(arguments As String) As Boolean
        Dim startinfo = New ProcessStartInfo()
        'start a new (hopefully secure) copy of us
        startinfo.UseShellExecute = True
        startinfo.WorkingDirectory = Environment.CurrentDirectory
        startinfo.FileName = Application.ExecutablePath
        startinfo.Arguments = arguments
        ' The "runas" verb with UseShellExecute asks the shell for elevation. A refused prompt
        ' raises Win32Exception and returns False, and the current process keeps running.
        startinfo.Verb = "runas"
        Try
            Process.Start(startinfo)
        Catch ex As Win32Exception
            ' The user refused to allow privileges elevation.
            Return False
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As IO.FileNotFoundException
            Return False
        End Try

        'exit because the new process took over
        Application.Exit()
        Return True

    End Function

End Class
