Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

Public Class DbObjectConnection
  Implements INotifyPropertyChanged
  ' Add support for the INotifyPropertyChanged

  ' Indicate a new property added
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Routes a change three ways. Without listeners it only clears the cached strings, except
  ''' inside SetConnectionString or for ExcelConnectionString itself. With listeners inside
  ''' SetConnectionString it queues the name. Otherwise it raises the name, or for
  ''' ExcelConnectionString flushes the queue first, and then raises both connection-string names.
  ''' </summary>
  Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
    If PropertyChangedEvent Is Nothing Then
      ' Nobody is listening to PropertyChanged
      ' we need to reset the connectionstring to
      ' be recomputed the next time it is accessed
      ' Setting the ExcelConnectionString is special
      ' we have ExcelConnectionString and Database
      If (Not ConnectionStringChanging AndAlso Not String.Equals(propertyName, "ExcelConnectionString", StringComparison.Ordinal)) Then
        ' The next read of either string rebuilds it from the current fields.
        ResetConnectionString()
      End If
    ElseIf ConnectionStringChanging Then
      ' We will deal with PropertyChanged later
      ' we need to add the PropertyChanged to a delayed
      ' events to be fired when the SetConnectionString is 
      ' complete
      delayedEvents.Add(propertyName)
    Else
      ' the PropertyChanged comes from the datagridview editor
      ' we want to trigger the rules once only when the editor is
      ' committed

      If (String.Equals(propertyName, "ExcelConnectionString", StringComparison.Ordinal)) Then
        ' Delayed update to the UI using SetConnectionString

        ' Fire the Notify on all delayed events since now
        ' Note: This should be empty because we trigger the event while the DbObjectConnection
        '       is not stable
        '       This is the trick to solve the chicken and egg problem of the DbConnection itself
        For Each evt As String In delayedEvents
          ' Queued names are raised before the two connection-string names, then cleared so each
          ' fires once.
          RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(evt))
        Next
        delayedEvents.Clear()

        ' Fire the notify on ExcelConnectionString and DatabaseConnectionString
        ' this will lead to the validation code to fire
        ' and update all other properties
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExcelConnectionString"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DatabaseConnectionString"))
      Else
        ' Immediate updates when the user is editing in the properties window
        ResetConnectionString()

        ' Fire the notify of the property changed
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        ' Notify that the connectionstring has also changed
        ' Notice, do not change ExceListObject ConnectionString here
        ' because all rowsets are sharing the same connection
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExcelConnectionString"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DatabaseConnectionString"))
      End If
    End If
  End Sub

  Public Function DebugName() As String
    Return String.Format(CultureInfo.InvariantCulture, "DbObjectConnection({0}, {1})", Me.ServerKey, Me.DatabaseKey)
  End Function

  Public Property CurrentDirectory As String

  Public Sub New()
  End Sub

  Public Sub New(currentDirectory As String)
    Me.CurrentDirectory = currentDirectory
  End Sub

  Private Sub ResetConnectionString()
    _ExcelConnectionString = Nothing
    _DatabaseConnectionString = Nothing
  End Sub

  Private _ExcelConnectionString As String

  Public Property ExcelConnectionString As String
    Get
      ' An empty cached value counts as not cached and is rebuilt on each read.
      If Not String.IsNullOrEmpty(_ExcelConnectionString) Then
        Return _ExcelConnectionString
      End If

      ' The OData string is built from the service fields only; the other path uses server,
      ' database, file and credentials.
      If _Provider.Server.IsOData Then
        _ExcelConnectionString = ODataConnectionStrings.ConnectionString(_Provider, Me.ServiceUrl, Me.HasMetadata, Me.AuthProvider, Me.Scope, Me.Accept)
      Else
        ' Built with the relative FileName and the selected provider, while
        ' DatabaseConnectionString uses FullFileName and DatabaseProvider.
        _ExcelConnectionString = DbConnectionStrings.ExcelConnectionString(_Provider, Me.Server, Me.Database, Me.FileName, Me.UserName, Me.Password, Me.Extended, Me.Encrypt, Me.Trust)
      End If

      Return _ExcelConnectionString
    End Get
    Set(value As String)
      ' Passing Nothing as provider name makes the provider come from the string itself.
      SetConnectionString(Nothing, value)
    End Set
  End Property

  Private _DatabaseConnectionString As String

  Public ReadOnly Property DatabaseConnectionString As String
    Get
      If Not String.IsNullOrEmpty(_DatabaseConnectionString) Then
        Return _DatabaseConnectionString
      End If

      If _Provider.Server.IsOData Then
        ' For OData both strings are the same text.
        _DatabaseConnectionString = ExcelConnectionString
      Else
        _DatabaseConnectionString = DbConnectionStrings.DatabaseConnectionString(Me.DatabaseProvider, Me.Server, Me.Database, Me.FullFileName, Me.UserName, Me.Password, Me.Extended, Me.Encrypt, Me.Trust)
      End If

      Return _DatabaseConnectionString
    End Get
  End Property

  ''' <summary>
  ''' Clears the cached strings, then parses with ConnectionStringChanging set so the property
  ''' setters below queue their events instead of raising them. The two notifications at the end
  ''' raise the queued names followed by the connection-string names.
  ''' </summary>
  Public Sub SetConnectionString(providerName As String, connectionString As String)
    ' Setting the connectionstring is complex,
    ' we follow the set keyword in a rigid manner to
    ' avoid event cycles
    ResetConnectionString()

    ' Start the change statement
    ' any PropertyChanged events are delayed
    ConnectionStringChanging = True

    ' No exception that work interface with the connectionstring parsing in DbConnectionStrings 
    ' should fail. If they do fail the application is in a corrupted state.
    ' no suitable way to recover at this point.

    Try
      ' The provider is computed based on the providerName, or the connection string
      Provider = DbProviders.GetProvider(providerName, connectionString)

      If String.IsNullOrEmpty(connectionString) Then
        ' Clear ConnectionString related elements
        Me.Server = Nothing
        Me.Database = Nothing
        Me.FileName = Nothing
        Me.UserName = Nothing
        ' Reset IntegratedSecurity to default 
        Me.IntegratedSecurity = True
        ' Clearing Password re-derives IntegratedSecurity from two empty credentials. The end
        ' result is True only where the provider supports integrated security, since the
        ' IntegratedSecurity setter masks the value.
        Me.Password = Nothing
        Me.Encrypt = Nothing
        Me.Trust = Nothing
        Me.CodePage = Nothing
        Me.ServiceUrl = Nothing
        Me.HasMetadata = Nothing
        Me.AuthProvider = Nothing
        Me.Scope = Nothing
        Me.Accept = Nothing
      ElseIf _Provider.Server.IsOData Then
        Me.Server = Nothing
        Me.Database = Nothing
        Me.FileName = Nothing
        Me.UserName = Nothing
        Me.IntegratedSecurity = _Provider.Server.IsIntegratedSecurityByDefault
        Me.Encrypt = Nothing
        Me.Trust = Nothing
        Me.CodePage = Nothing
        Me.ServiceUrl = ODataConnectionStrings.ServiceUrl(connectionString)
        Me.HasMetadata = ODataConnectionStrings.HasMetadata(connectionString)
        Me.AuthProvider = ODataConnectionStrings.AuthProvider(connectionString)
        Me.Scope = ODataConnectionStrings.Scope(connectionString)
        Me.Accept = ODataConnectionStrings.Accept(connectionString)

        _ExcelConnectionString = connectionString
        _DatabaseConnectionString = connectionString
      Else
        ' Compute ConnectionString related elements
        Me.Server = DbConnectionStrings.Server(connectionString)
        Me.Database = DbConnectionStrings.Database(connectionString)
        Me.FileName = DbConnectionStrings.FileName(connectionString)
        Me.UserName = DbConnectionStrings.UserName(connectionString)
        Me.Password = DbConnectionStrings.Password(connectionString)
        Me.CodePage = DbConnectionStrings.CodePage(connectionString)
        ' IntegratedSecurity is set after UserName and Password because their setters also
        ' rewrite it, so this line has the final say. It is on only when the provider supports
        ' it and either the string asks for it or the provider defaults to it with no user name
        ' and no password parsed.
        Me.IntegratedSecurity = _Provider.Server.IsIntegratedSecuritySupported AndAlso (DbConnectionStrings.IntegratedSecurity(connectionString) OrElse (_Provider.Server.IsIntegratedSecurityByDefault AndAlso String.IsNullOrEmpty(_UserName) AndAlso String.IsNullOrEmpty(_Password)))
        Me.Encrypt = DbConnectionStrings.Encrypt(connectionString)
        Me.Trust = DbConnectionStrings.Trust(connectionString)
        Dim port As String = DbConnectionStrings.Port(connectionString)
        ' The port goes straight into the field, so no Server change event is raised for it.
        If Not String.IsNullOrEmpty(port) Then Me._Server = DbConnectionStrings.AddPort(_Server, port, _Provider.Server.PortDelimiter)
        Me.ServiceUrl = Nothing
        Me.HasMetadata = Nothing
        Me.AuthProvider = Nothing
        Me.Scope = Nothing
        Me.Accept = Nothing

        ' When there no server and a single computed filename
        ' convert it to a filename only (no server)
        If _Provider.Server.IsFileNameSupported AndAlso Not _Provider.Server.IsServerSupported AndAlso String.IsNullOrEmpty(_FileName) AndAlso Not String.IsNullOrEmpty(_Server) Then
          ' A provider that takes only a file name gets the parsed server value as its file
          ' name; the field is cleared directly, without a Server event.
          Me.FileName = _Server
          Me._Server = Nothing
        End If

        ' When there no database and a single computed filename
        ' convert it to a filename only (no database)
        If _Provider.Server.IsFileNameSupported AndAlso Not _Provider.Server.IsDatabaseSupported AndAlso String.IsNullOrEmpty(_FileName) AndAlso Not String.IsNullOrEmpty(_Database) Then
          ' Same for a database value; _Database is read directly because the Database getter
          ' returns Nothing for such providers.
          Me.FileName = _Database
          Me._Database = Nothing
        End If
      End If
    Finally
      ' Cleared in Finally so a parse exception does not leave later edits queued forever; the
      ' exception still propagates and the final notifications are then skipped.
      ConnectionStringChanging = False
    End Try

    ' ExcelLisstObjRowset event handlers listen to ExcelConnectionString change event to update the ListObject itself
    NotifyPropertyChanged("ExcelConnectionString")
    ' With listeners, the first call flushes the queue and raises both string names; this call
    ' takes the general branch and raises them once more.
    NotifyPropertyChanged("DatabaseConnectionString")
  End Sub

  ' Private variables
  Private delayedEvents As List(Of String) = New List(Of String)()
  ''' <summary>
  ''' True only while SetConnectionString parses.
  ''' </summary>
  Private ConnectionStringChanging As Boolean = False
  Private _Provider As DbProvider = DbProviders.NotInitializedProvider
  Private _Server As String
  Private _Database As String
  Private _FileName As String
  ''' <summary>
  ''' Default True matches the reset applied for an empty connection string.
  ''' </summary>
  Private _IntegratedSecurity As Boolean = True
  Private _UserName As String
  Private _Password As String
  Private _Encrypt As Boolean
  Private _Trust As Boolean
  Private _CodePage As String
  Private _ServiceUrl As String
  Private _HasMetadata As Boolean
  Private _AuthProvider As String
  Private _Scope As String
  Private _Accept As String
  Private _UserAgent As String
  Private _Timeout As Integer
  Private _Pages As Integer
  Private _RootPath As String

  Private Shared _ChangeSqlOleDbToNet As Boolean = False

  ''' <summary>
  '''   Indicates if the PublisherControlPane allows users to select a database while the running program is x86 only
  ''' </summary>
  Public Shared Property ChangeSqlOleDbToNet As Boolean
    Get
      Return _ChangeSqlOleDbToNet
    End Get
    Set(ByVal value As Boolean)
      _ChangeSqlOleDbToNet = value
    End Set
  End Property

  ' This jiggery allows users to select a database while the running program is x86
  Public ReadOnly Property DatabaseProvider As DbProvider
    Get
      ' Only DatabaseConnectionString uses this swap; ExcelConnectionString keeps the SQLOLEDB
      ' provider. The match is a case-insensitive substring of ProviderID.
      If ChangeSqlOleDbToNet AndAlso Provider.ProviderID.IndexOf("Provider=SQLOLEDB", StringComparison.OrdinalIgnoreCase) >= 0 Then
        Return DbProviders.SqlServerNetProvider
      Else
        Return _Provider
      End If
    End Get
  End Property

  Public Property Provider As DbProvider
    Get
      Return _Provider
    End Get
    Set(value As DbProvider)
      ' Providers count as equal by name and ID ignoring case, so assigning an equal one keeps
      ' the current instance and raises no event. Nothing is replaced by GetProvider(Nothing).
      If Not DbProvider.Equals(_Provider, value) Then
        _Provider = If(value Is Nothing, DbProviders.GetProvider(Nothing), value)
        NotifyPropertyChanged("Provider")
      End If
    End Set
  End Property

  Public Property Server As String
    Get
      Return _Server
    End Get
    Set(value As String)
      ' VB's <> treats Nothing and "" as equal, so switching between them raises no event here,
      ' unlike the String.Equals setters.
      If _Server <> value Then
        _Server = value
        NotifyPropertyChanged("Server")
      End If
    End Set
  End Property

  Public Property Database As String
    Get
      ' Hides the stored value when the provider has no database; the field keeps it, so it
      ' shows again after switching back.
      Return If(_Provider.Server.IsDatabaseSupported, _Database, Nothing)
    End Get
    Set(value As String)
      If Not String.Equals(_Database, value, StringComparison.Ordinal) Then
        _Database = value
        NotifyPropertyChanged("Database")
      End If
    End Set
  End Property

  Public Property FileName As String
    Get
      Return If(_Provider.Server.IsFileNameSupported, _FileName, Nothing)
    End Get
    Set(value As String)
      If Not String.Equals(_FileName, value, StringComparison.Ordinal) Then
        _FileName = value
        NotifyPropertyChanged("FileName")
      End If
    End Set
  End Property


  Public Property IntegratedSecurity As Boolean
    Get
      Return _IntegratedSecurity
    End Get
    Set(value As Boolean)
      If _IntegratedSecurity <> value Then
        ' Asking for True on a provider without integrated security stores False, yet the event
        ' is still raised.
        _IntegratedSecurity = value AndAlso _Provider.Server.IsIntegratedSecuritySupported
        NotifyPropertyChanged("IntegratedSecurity")
      End If
    End Set
  End Property


  ''' <summary>
  '''   User Name to access the Server Host
  '''   Can be Nothing if the selected provider does no require a user name to access the Server Host
  '''   Can be Nothing if the UseWindowsAuth is True.
  ''' </summary>
  Public Property UserName As String
    Get
      ' Returns Nothing under integrated security; the field keeps the entered name.
      Return If(_IntegratedSecurity, Nothing, _UserName)
    End Get
    Set(value As String)
      If Not String.Equals(_UserName, value, StringComparison.Ordinal) Then
        ' Any change re-derives IntegratedSecurity: on only while both user name and password
        ' are empty.
        _UserName = value
        NotifyPropertyChanged("UserName")
        ' cleanup
        IntegratedSecurity = String.IsNullOrEmpty(_UserName) AndAlso String.IsNullOrEmpty(_Password)
      End If
    End Set
  End Property

  ''' <summary>
  '''   Password to access the Server Host
  '''   Can be Nothing if the selected provider does no require a user name to access the Server Host
  '''   Can be Nothing if the UseWindowsAuth is True.
  ''' </summary>
  Public Property Password As String
    Get
      Return If(_IntegratedSecurity, Nothing, _Password)
    End Get
    Set(value As String)
      If Not String.Equals(_Password, value, StringComparison.Ordinal) Then
        _Password = value
        NotifyPropertyChanged("Password")
        ' cleanup
        IntegratedSecurity = String.IsNullOrEmpty(_UserName) AndAlso String.IsNullOrEmpty(_Password)
      End If
    End Set
  End Property

  Public Property Encrypt As Boolean
    Get
      Return _Encrypt
    End Get
    Set(value As Boolean)
      If _Encrypt <> value Then
        _Encrypt = value
        NotifyPropertyChanged("Encrypt")
      End If
    End Set
  End Property

  Public Property Trust As Boolean
    Get
      Return _Trust
    End Get
    Set(value As Boolean)
      If _Trust <> value Then
        _Trust = value
        NotifyPropertyChanged("Trust")
      End If
    End Set
  End Property

  Public Property CodePage As String
    Get
      Return _CodePage
    End Get
    Set(value As String)
      If Not String.Equals(_CodePage, value, StringComparison.Ordinal) Then
        _CodePage = value
        NotifyPropertyChanged("CodePage")
      End If
    End Set
  End Property

  Public Property ServiceUrl As String
    Get
      Return _ServiceUrl
    End Get
    Set(value As String)
      ' Same Nothing-equals-"" rule as Server.
      If _ServiceUrl <> value Then
        _ServiceUrl = value
        NotifyPropertyChanged("ServiceUrl")
      End If
    End Set
  End Property

  Public Property HasMetadata As Boolean
    Get
      Return _HasMetadata
    End Get
    Set(value As Boolean)
      If _HasMetadata <> value Then
        _HasMetadata = value
        NotifyPropertyChanged("HasMetadata")
      End If
    End Set
  End Property

  Public Property AuthProvider As String
    Get
      Return _AuthProvider
    End Get
    Set(value As String)
      If Not String.Equals(_AuthProvider, value, StringComparison.Ordinal) Then
        _AuthProvider = value
        NotifyPropertyChanged("AuthProvider")
      End If
    End Set
  End Property

  Public Property Scope As String
    Get
      Return _Scope
    End Get
    Set(value As String)
      If Not String.Equals(_Scope, value, StringComparison.Ordinal) Then
        _Scope = value
        NotifyPropertyChanged("Scope")
      End If
    End Set
  End Property

  Public Property AuthData As String
    Get
      Return _AuthData
    End Get
    Set(value As String)
      ' No event and no cache reset; AuthData is not part of either connection string.
      _AuthData = value
    End Set
  End Property

  Private _AuthData As String

  Public Property Accept As String
    Get
      Return _Accept
    End Get
    Set(value As String)
      If Not String.Equals(_Accept, value, StringComparison.Ordinal) Then
        _Accept = value
        NotifyPropertyChanged("Accept")
      End If
    End Set
  End Property

  Public Property UserAgent As String
    Get
      Return _UserAgent
    End Get
    Set(value As String)
      If Not String.Equals(_UserAgent, value, StringComparison.Ordinal) Then
        _UserAgent = value
        NotifyPropertyChanged("UserAgent")
      End If
    End Set
  End Property

  Public Property Timeout As Integer
    Get
      Return _Timeout
    End Get
    Set(value As Integer)
      If _Timeout <> value Then
        _Timeout = value
        NotifyPropertyChanged("Timeout")
      End If
    End Set
  End Property

  Public Property Pages As Integer
    Get
      Return _Pages
    End Get
    Set(value As Integer)
      If _Pages <> value Then
        _Pages = value
        NotifyPropertyChanged("Pages")
      End If
    End Set
  End Property

  Public Property RootPath As String
    Get
      Return _RootPath
    End Get
    Set(value As String)
      If Not String.Equals(_RootPath, value, StringComparison.Ordinal) Then
        _RootPath = value
        NotifyPropertyChanged("RootPath")
      End If
    End Set
  End Property


  ' DbFormatLoad
  Public Property DbFormatLoadQuery As String
    Get
      Return Me._DbFormatLoadQuery
    End Get
    Set(value As String)
      Me._DbFormatLoadQuery = value
    End Set
  End Property

  Private _DbFormatLoadQuery As String

  ' DbFormatSave
  Public Property DbFormatSaveQuery As String
    Get
      Return Me._DbFormatSaveQuery
    End Get
    Set(value As String)
      Me._DbFormatSaveQuery = value
    End Set
  End Property

  Private _DbFormatSaveQuery As String


#Region "CredentialsOk"

  ''' <summary>
  '''   Return true if the user inputted all the fields required to access the ServerHost with a simple query.
  '''   See: PublisherConnectionWizard where the check box control store the result.
  '''   Use this method to validate if the ConnectionString is complete enough to save in the database,
  '''   It does not validate the connection string right, 
  '''   It may not be enough to access the full ConnectionString.
  ''' </summary>
  Public ReadOnly Property IsServerCredentialsOk As Boolean
    Get
      If Not Provider.Server.IsSaveToDB Then Return False

      ' A server is required only when the provider has one and does not accept it empty;
      ' IntegratedSecurity then settles the check before user name and password are looked at.
      If Provider.Server.IsServerSupported AndAlso String.IsNullOrEmpty(Server) AndAlso
         Not Provider.Server.IsServerEmptySupported Then
        ' Missing server
        Return False
      ElseIf Provider.Server.IsIntegratedSecuritySupported AndAlso IntegratedSecurity Then
        ' Can use integrated security
        Return True
      Else
        ' No integrated security, need user & password
        If Provider.Server.IsUserNameSupported AndAlso
           (String.IsNullOrEmpty(UserName) OrElse
                                    Provider.Server.IsPasswordSupported AndAlso String.IsNullOrEmpty(Password)) Then
          ' Missing user or password 
          Return False
        End If
        ' Also reached when user names are unsupported. AndAlso binds tighter than OrElse, so an
        ' empty password fails only where passwords are supported.
        Return True
      End If
    End Get
  End Property

  ''' <summary>
  '''   Return true if the user inputted all the fields required to access the Database with a simple query.
  '''   See: PublisherConnectionWizard where the check box control store the result.
  '''   Use this method to validate if the ConnectionString is complete enough to save in the database,
  '''   It does not validate the connection string right, 
  '''   It may not be enough to access the full ConnectionString.
  ''' </summary>
  Public ReadOnly Property IsDatabaseCredentialsOk As Boolean
    Get
      ' User did not provide enough server information
      If Not IsServerCredentialsOk Then Return False

      ' Database providers need a database, file providers a file, providers with both need
      ' either one.
      If Not _Provider.Server.IsDatabaseSupported AndAlso Not _Provider.Server.IsFileNameSupported Then
        ' Database and filename are not supported
        Return True
      ElseIf _Provider.Server.IsDatabaseSupported AndAlso _Provider.Server.IsFileNameSupported Then
        ' Both Database and filename are supported, need either one
        Return If(String.IsNullOrEmpty(Database) AndAlso String.IsNullOrEmpty(FileName), False, True)
      ElseIf _Provider.Server.IsDatabaseSupported Then
        ' Only Database is supported
        Return If(String.IsNullOrEmpty(Database), False, True)
      ElseIf _Provider.Server.IsFileNameSupported Then
        ' Only filename is supported
        Return If(String.IsNullOrEmpty(FileName), False, True)
      End If
      Return True
    End Get
  End Property

#End Region


  ''' <summary>
  '''   Return True if the selected server is an instance of SQL Azure
  ''' </summary>
  Public ReadOnly Property IsSqlAzure As Boolean
    Get
      ' Return true if the ServerDisplayName contains ".database.windows.net".
      If String.IsNullOrEmpty(Server) Then Return False
      ' > 0 rather than >= 0 requires a host part before the suffix;
      ' "myserver.database.windows.net" matches at index 8.
      Return Server.IndexOf(".DATABASE.WINDOWS.NET", StringComparison.OrdinalIgnoreCase) > 0
    End Get
  End Property


  ''' <summary>
  '''   Return a name for the selected server, ready to dsplay to the user.
  ''' </summary>
  Public ReadOnly Property ServerDisplayName As String
    Get
      ' When showing SQL Azure Server names to the end users, always use lower case
      If IsSqlAzure Then
        ' Lower case is for display only; ServerKey and the equality checks use the stored name.
        Return LCase(_Server)
      End If

      Return _Server
    End Get
  End Property

  ''' <summary>
  '''   Return a name for the selected database, ready to dsplay to the user.
  ''' </summary>
  Public ReadOnly Property DatabaseOrFileName As String
    Get
      If Not String.IsNullOrEmpty(Database) Then Return Database
      If Not String.IsNullOrEmpty(FileName) Then Return FileName
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Resolves a bare file name against CurrentDirectory: "C:\Data" and "book.mdb" give
  ''' "C:\Data\book.mdb". Names with a directory part, or containing "|", are returned as they
  ''' are. The "|" test runs first, so GetDirectoryName never sees that character.
  ''' </summary>
  Public ReadOnly Property FullFileName As String
    Get
      ' If provider does not support a filename
      ' Return nothing
      If Not _Provider.Server.IsFileNameSupported OrElse String.IsNullOrEmpty(_FileName) Then Return Nothing

      ' No fixed directory, FileName is full path
      ' Or FileName uses a substitution string
      If String.IsNullOrEmpty(CurrentDirectory) OrElse _FileName.IndexOf("|"c) >= 0 Then
        Return _FileName
      ElseIf String.IsNullOrEmpty(Path.GetDirectoryName(_FileName)) Then
        If CurrentDirectory.EndsWith("\", StringComparison.Ordinal) Then
          Return Path.Combine(CurrentDirectory, _FileName)
        Else
          Return Path.Combine(CurrentDirectory & "\", _FileName)
        End If
      End If

      Return _FileName
    End Get
  End Property


  ''' <summary>
  '''   Return the extended properties of the connection string
  ''' </summary>
  Public ReadOnly Property Extended As String
    Get
      ' CodePage "1252" gives "CodePage=1252"; no code page gives Nothing.
      Dim extendedValue As String = Nothing

      If Not String.IsNullOrEmpty(CodePage) Then
        extendedValue = "CodePage=" & CodePage
      End If

      Return extendedValue
    End Get
  End Property


  ''' <summary>
  '''     Returns a key that identifies the server of the connection
  ''' </summary>
  Public ReadOnly Property ServerKey As String
    Get
      ' SQL Server keys are the name before any ';' without a type prefix, so "srv;x" gives
      ' "srv". Other keys are "ServerType.name" with the enum name; a DSN without server uses
      ' ProviderID as the name, and any other empty server leaves a trailing dot.
      If _Provider.Server.ServerType = DbServerType.SqlServer AndAlso Not String.IsNullOrEmpty(_Server) Then
        ' Sql Server names are used without the part after the semicolon
        Return If(Server.IndexOf(";"c) < 0, Server, Server.Substring(0, Server.IndexOf(";"c)))
      ElseIf _Provider.IsDsn AndAlso String.IsNullOrEmpty(_Server) Then
        ' When there is no server, use the DSN name as ServerKey
        Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", _Provider.Server.ServerType, _Provider.ProviderID)
      Else
        Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", _Provider.Server.ServerType, If(Not String.IsNullOrEmpty(Server) AndAlso Server.IndexOf(";"c) >= 0, Server.Substring(0, Server.IndexOf(";"c)), Server))
      End If
    End Get
  End Property
  ''' <summary>
  '''     Returns a key that identifies the server and the database of the connection
  ''' </summary>
  Public ReadOnly Property ServerDatabaseKey As String
    Get
      Return ServerKey & "." & DatabaseKey
    End Get
  End Property


  ''' <summary>
  '''   Returns the DatabaseKey for the current database otherwise file, 
  '''   Returns string.Empty if no database is selected
  ''' </summary>
  Public ReadOnly Property DatabaseKey As String
    Get
      If Not String.IsNullOrEmpty(_Database) AndAlso _Provider.Server.IsDatabaseSupported Then
        ' A name with a dot is wrapped in double quotes: sales.2 becomes "sales.2", so
        ' ServerDatabaseKey reads srv."sales.2".
        Return If(_Database.IndexOf("."c) >= 0, """" & _Database & """", _Database)
      ElseIf Not String.IsNullOrEmpty(_FileName) AndAlso _Provider.Server.IsFileNameSupported Then
        ' Provider uses filename to publish tables to the database
        Dim publishFileName As String
        ' GetFileName throws ArgumentException for invalid path characters; the whole stored
        ' name is used then. "C:\x\book.xlsx" gives book.xlsx, quoted because of its dot.
        Try
          publishFileName = Path.GetFileName(_FileName)
        Catch ex As ArgumentException
          ' Path contains invalid characters
          publishFileName = _FileName
        End Try

        Return If(publishFileName.IndexOf("."c) >= 0, """" & publishFileName & """", publishFileName)
      End If

      ' With neither, ServerDatabaseKey ends with a bare dot.
      Return String.Empty
    End Get
  End Property

#Region "Equality"

  Public Shared Function ServerEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
    If objA Is Nothing AndAlso objB Is Nothing Then Return True
    If objA Is Nothing OrElse objB Is Nothing Then Return False
    ' Two Nothings are equal, one Nothing is not. The provider itself is not compared, only its
    ' server and the server name ignoring case.
    Return DbServer.Equals(objA.Provider.Server, objB.Provider.Server) AndAlso
           String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase)
  End Function

  Public Shared Function DatabaseEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
    If objA Is Nothing AndAlso objB Is Nothing Then Return True
    If objA Is Nothing OrElse objB Is Nothing Then Return False
    ' The database is skipped when objA's provider has no database.
    Return DbServer.Equals(objA.Provider.Server, objB.Provider.Server) AndAlso
          String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase) AndAlso
          (Not objA.Provider.Server.IsDatabaseSupported OrElse
           String.Equals(objA.Database, objB.Database, StringComparison.OrdinalIgnoreCase))
  End Function

  Public Shared Function ConnectionEquals(objA As DbObjectConnection, objB As DbObjectConnection) As Boolean
    If objA Is Nothing AndAlso objB Is Nothing Then Return True
    If objA Is Nothing OrElse objB Is Nothing Then Return False
    ' Compares the full built string ignoring case, credentials included; reading it may build
    ' and cache the string on both objects.
    Return String.Equals(objA.ExcelConnectionString, objB.ExcelConnectionString, StringComparison.OrdinalIgnoreCase)
  End Function

#End Region
End Class
