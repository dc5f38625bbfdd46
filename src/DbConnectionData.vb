''' <summary>
''' Holds the state shared by the connection wizard: a DbObjectConnection created with the object
''' and never replaced, the start folder, path and timeout settings, a replaceable helper, SQL text
''' and script flags. Only InitialDirectory has a side effect: setting it also sets the connection's
''' CurrentDirectory.
''' </summary>
Public Class DbConnectionData
    Private _Connection As New DbObjectConnection
    Private _InitialDirectory As String
    Private _KeepDatabasePath As Boolean
    ''' <summary>
    ''' Starts at -1 until a caller assigns a timeout.
    ''' </summary>
    Private _ConnectionTimeout As Integer = -1
    ''' <summary>
    ''' Defaults to a ConnectionWizardHelper instance; callers may swap in another
    ''' IConnectionWizardHelper through Helper.
    ''' </summary>
    Private _Helper As IConnectionWizardHelper = New ConnectionWizardHelper
    Private _SQL As String
    Private _ScriptExecuteConfirmMessage As String
    Private _ScriptExecuted As Boolean

    ReadOnly Property Connection() As DbObjectConnection
        Get
            Return _Connection
        End Get
    End Property
    Property InitialDirectory() As String
        Get
            Return _InitialDirectory
        End Get
        Set(ByVal Value As String)
            ' Stored here and pushed to the connection, so both agree only while the folder is
            ' changed through this property.
            _InitialDirectory = Value
            Me.Connection.CurrentDirectory = Value
        End Set
    End Property
    Property KeepDatabasePath() As Boolean
        Get
            Return _KeepDatabasePath
        End Get
        Set(ByVal Value As Boolean)
            _KeepDatabasePath = Value
        End Set
    End Property
    Property ConnectionTimeout() As Integer
        Get
            Return _ConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            _ConnectionTimeout = Value
        End Set
    End Property
    Property Helper() As IConnectionWizardHelper
        Get
            Return _Helper
        End Get
        Set(ByVal Value As IConnectionWizardHelper)
            _Helper = Value
        End Set
    End Property
    Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal Value As String)
            _SQL = Value
        End Set
    End Property
    Friend Property ScriptExecuteConfirmMessage() As String
        Get
            Return _ScriptExecuteConfirmMessage
        End Get
        Set(ByVal Value As String)
            _ScriptExecuteConfirmMessage = Value
        End Set
    End Property
    ''' <summary>
    ''' Friend, so only code in this assembly can read or set whether the script was run.
    ''' </summary>
    Friend Property ScriptExecuted() As Boolean
        Get
            Return _ScriptExecuted
        End Get
        Set(ByVal Value As Boolean)
            _ScriptExecuted = Value
        End Set
    End Property

End Class
