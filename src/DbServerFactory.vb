''' <summary>
''' Gives each server type its configured DbServer.
''' </summary>
Public NotInheritable Class DbServerFactory

    Private Sub New()
    End Sub

    Public Shared ReadOnly TraceProvider As New BooleanSwitch("TraceProvider", "Writes each created provider to the debug output")

    Private Shared ReadOnly Servers As New Dictionary(Of DbServerType, DbServer)

    Public Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        SyncLock Servers
            Dim server As DbServer = Nothing
            If Not Servers.TryGetValue(serverType, server) Then
                server = New DbServer(serverType)
                Servers.Add(serverType, server)
            End If
            Return server
        End SyncLock
    End Function

End Class
