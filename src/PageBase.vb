''' <summary>
''' Base for step pages: holds connection data and host-assigned callbacks, tracks whether the step
''' is complete and whether another step follows, and offers overridable hooks that do nothing or
''' approve by default.
''' </summary>
Public Class PageBase
    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Property ConnectionData As DbConnectionData

    Friend UpdateButtons As Action
    Friend ExecuteScript As Action
    Friend ShowHelp As Action

    Private _StepComplete As Boolean = False
    Friend Property StepComplete As Boolean
        Get
            Return _StepComplete
        End Get
        Set(value As Boolean)
            ' The callback runs only on a real change and only if assigned, so values set before
            ' the host wires UpdateButtons trigger no refresh.
            If _StepComplete <> value Then
                _StepComplete = value
                If UpdateButtons IsNot Nothing Then
                    UpdateButtons()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts True, so a page reports a following step unless it clears this.
    ''' </summary>
    Private _HasNextStep As Boolean = True
    Friend Property HasNextStep As Boolean
        Get
            Return _HasNextStep
        End Get
        Set(value As Boolean)
            If _HasNextStep <> value Then
                _HasNextStep = value
                If UpdateButtons IsNot Nothing Then
                    UpdateButtons()
                End If
            End If
        End Set
    End Property

    Friend Overridable Sub AutoResize()

    End Sub

    ''' <summary>
    ''' Defaults to approving; overrides may return False to decline.
    ''' </summary>
    Friend Overridable Function Confirm() As Boolean
        Return True
    End Function

    Friend Overridable Sub Reload()

    End Sub
End Class
