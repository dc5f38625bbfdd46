' Keeps the status and message of the most recent execution in shared fields, so one pair of
' values is shared by all callers. Code outside the assembly can read but not set them, and the
' status starts as NotInitialized.
Option Strict On


#Region "DbLastExecuteStatus class"
Public NotInheritable Class DbLastExecuteStatus
    Private Shared _LastMessage As String
    Private Shared _LastStatus As DbExecuteStatus = DbExecuteStatus.NotInitialized

    Private Sub New()
    End Sub

    Public Shared Property LastStatus() As DbExecuteStatus
        Get
            Return _LastStatus
        End Get
        Friend Set(value As DbExecuteStatus)
            _LastStatus = value
        End Set
    End Property

    Public Shared Property LastMessage() As String
        Get
            Return _LastMessage
        End Get
        Friend Set(value As String)
            _LastMessage = value
        End Set
    End Property
End Class
#End Region
