' DbProvider describes one data-access provider: its name, ID, class type, provider type and the
' DbServer that DbServerFactory returns for its server type. The constructor works out wizard
' visibility and query-table support once, from the class and provider type. After that, only
' ShowInConnectionWizard, Description, Installed and ProviderGenericID can still change. Equality
' uses the name and ID only, and DbProviderComparer sorts by provider type, then class type, then
' ID.
Imports System.Globalization

Public Class DbProvider

  Public Function DebugName() As String
    Return String.Format(CultureInfo.InvariantCulture, "DbProvider({0}, {1}, {2}, {3}, {4})", _ProviderName, _ProviderID, _ProviderClassType, _ProviderType, _Server.ServerType)
  End Function

  ''' <summary>
  ''' Two Nothing values are equal, and Nothing never equals an instance; class type, provider type
  ''' and server are ignored, so two providers with the same name and ID compare equal even if those
  ''' differ.
  ''' </summary>
  Public Shared Function Equals(objA As DbProvider, objB As DbProvider) As Boolean
    If objA Is Nothing AndAlso objB Is Nothing Then Return True
    If objA Is Nothing OrElse objB Is Nothing Then Return False
    Return String.Equals(objA.ProviderName, objB.ProviderName, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(objA.ProviderID, objB.ProviderID, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' With no public constructor, instances can only come from the Friend constructor inside this
  ''' assembly.
  ''' </summary>
  Private Sub New()
  End Sub

  Friend Sub New(providerName As String, providerID As String, providerClassType As DbProviderClassType, providerType As DbProviderType, serverType As DbServerType)
    _ProviderName = providerName
    _ProviderID = providerID
    _ProviderClassType = providerClassType
    _ProviderType = providerType
    ' The DbServer comes from the factory, so Server carries the capability flags that callers
    ' check, such as IsDatabaseSupported.
    _Server = DbServerFactory.GetServer(serverType)

    ' ProviderGenericID starts out equal to the ID but is settable on its own, so it can later
    ' differ from ProviderID.
    ProviderGenericID = providerID

    ' A .NET-class provider for a SqlServer server type starts hidden from the connection wizard;
    ' the public setter can still turn it back on.
    If providerClassType = DbProviderClassType.Net AndAlso
       _Server.ServerType = DbServerType.SqlServer Then
      ' Show Sql Server Ole Db over .NET drivers 
      ' which are slower than Ole DB drivers
      ShowInConnectionWizard = False
    End If

    If providerType = DbProviderType.GaltarioWeb OrElse
       providerType = DbProviderType.GaltarioText OrElse
       providerType = DbProviderType.DB2OleDbMS Then
      _ShowInPublishWizard = False
    End If

    ' Any .NET-class provider has query tables turned off whatever its provider type, and so do
    ' the three listed provider types.
    If _ProviderClassType = DbProviderClassType.Net OrElse
       _ProviderType = DbProviderType.SqlServerCeOleDb OrElse
       _ProviderType = DbProviderType.GaltarioWeb OrElse
       _ProviderType = DbProviderType.GaltarioText Then
      _IsQueryTableSupported = False
    End If

    ' The debug line is written only while the factory's trace switch is enabled.
    If DbServerFactory.TraceProvider.Enabled Then
      Debug.WriteLine(DebugName())
    End If
  End Sub

  Private _ProviderName As String
  Private _ProviderID As String
  Private _ProviderClassType As DbProviderClassType
  Private _ProviderType As DbProviderType
  Private _Server As DbServer
  Private _ShowInPublishWizard As Boolean = True
  Private _IsQueryTableSupported As Boolean = True
  Private _ProviderGenericID As String

  Public ReadOnly Property ProviderName As String
    Get
      Return _ProviderName
    End Get
  End Property

  Public ReadOnly Property ProviderID As String
    Get
      Return _ProviderID
    End Get
  End Property

  Public Property ProviderGenericID As String
    Get
      Return _ProviderGenericID
    End Get
    Set(value As String)
      _ProviderGenericID = value
    End Set
  End Property

  Public ReadOnly Property ProviderClassType As DbProviderClassType
    Get
      Return _ProviderClassType
    End Get
  End Property

  Public ReadOnly Property ProviderType As DbProviderType
    Get
      Return _ProviderType
    End Get
  End Property

  Public ReadOnly Property Server As DbServer
    Get
      Return _Server
    End Get
  End Property

  ''' <summary>
  ''' For .NET-class providers the key gets a suffix before the server looks it up, so objectType
  ''' "X" is looked up as "X_NET"; every other class type uses the key unchanged.
  ''' </summary>
  Public Function ExecuteFormat(objectType As String) As String
    Select Case _ProviderClassType
      Case DbProviderClassType.Net : Return Server.ExecuteFormat(objectType & "_NET")
      Case Else : Return Server.ExecuteFormat(objectType)
    End Select
  End Function

  Private _ShowInConnectionWizard As Boolean = True
  Public Property ShowInConnectionWizard As Boolean
    Get
      Return _ShowInConnectionWizard
    End Get
    Set(value As Boolean)
      _ShowInConnectionWizard = value
    End Set
  End Property

  Public ReadOnly Property ShowInPublishWizard As Boolean
    Get
      Return _ShowInPublishWizard
    End Get
  End Property

  ''' <summary>
  '''   Description of the provider
  ''' </summary>
  Private _Description As String
  Public Property Description As String
    Get
      Return _Description
    End Get
    Set(value As String)
      _Description = value
    End Set
  End Property


  Private _Installed As Boolean = False
  Public Property Installed As Boolean
    Get
      Return _Installed
    End Get
    Set(value As Boolean)
      _Installed = value
    End Set
  End Property

  Public ReadOnly Property IsQueryTableSupported As Boolean
    Get
      Return _IsQueryTableSupported
    End Get
  End Property

  Public ReadOnly Property IsDsn As Boolean
    Get
      Return ProviderClassType = DbProviderClassType.Dsn
    End Get
  End Property

  ''' <summary>
  ''' Each DSN property is read through OdbcTools with ProviderID as the key on every access, with
  ''' no caching here.
  ''' </summary>
  Public ReadOnly Property DsnServer As String
    Get
      Return OdbcTools.DsnServer(_ProviderID)
    End Get
  End Property

  Public ReadOnly Property DsnDatabase As String
    Get
      Return OdbcTools.DsnDatabase(_ProviderID)
    End Get
  End Property

  Public ReadOnly Property DsnIntegratedSecurity As Boolean
    Get
      Return OdbcTools.DsnIntegratedSecurity(_ProviderID)
    End Get
  End Property

  Public ReadOnly Property DsnUserName As String
    Get
      Return OdbcTools.DsnUserName(_ProviderID)
    End Get
  End Property

  Public ReadOnly Property DsnPassword As String
    Get
      Return OdbcTools.DsnPassword(_ProviderID)
    End Get
  End Property

End Class

Public Class DbProviderComparer
  Implements IComparer(Of DbProvider)

  ''' <summary>
  ''' A Nothing argument throws, so a list being sorted must not hold Nothing entries.
  ''' </summary>
  Public Function Compare(x As DbProvider, y As DbProvider) As Integer Implements IComparer(Of DbProvider).Compare
    If x Is Nothing Then Throw New ArgumentNullException("x")
    If y Is Nothing Then Throw New ArgumentNullException("y")

    If CInt(x.ProviderType) < CInt(y.ProviderType) Then Return -1
    If CInt(x.ProviderType) > CInt(y.ProviderType) Then Return 1
    If CInt(x.ProviderClassType) < CInt(y.ProviderClassType) Then Return -1
    If CInt(x.ProviderClassType) > CInt(y.ProviderClassType) Then Return 1
    ' Ties on both types fall back to an ordinal, case-sensitive ID compare, so "B" (code 66)
    ' sorts before "a" (code 97).
    Return String.Compare(x.ProviderID, y.ProviderID, StringComparison.Ordinal)
  End Function
End Class
