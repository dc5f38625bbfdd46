' Runs a maintenance command on a SQL Server Compact database through the provider registered
' under a given name, without referencing that provider at compile time. ExecuteEngineCommand
' resolves the factory, finds SqlCeEngine in its assembly by name, builds it from the connection
' string and calls the named method late-bound. Failures return False and put the exception text
' in message.
Imports System.Data.Common
Imports System.IO
Imports System.Configuration

Public NotInheritable Class DbSqlCeHelper

    Private Sub New()

    End Sub

    Public Shared Function CreateDatabase(ByVal providerName As String, ByVal connectionString As String, ByRef message As String) As Boolean
        Return ExecuteEngineCommand(providerName, connectionString, "CreateDatabase", message)
    End Function

    Public Shared Function ExecuteEngineCommand(ByVal providerName As String, ByVal connectionString As String, ByVal command As String, ByRef message As String) As Boolean
        Dim engineType As Type = Nothing
        Dim engine As Object = Nothing
        Dim factory As DbProviderFactory = Nothing

        Try
            factory = DbProviderFactories.GetFactory(providerName)
            ' The engine type is looked up by string in the factory's own assembly; if it is
            ' absent, engineType stays Nothing and CreateInstance below throws, which the second
            ' Catch turns into False.
            Dim providerAssembly As Reflection.Assembly = Reflection.Assembly.Load(factory.GetType().Assembly.FullName)
            engineType = providerAssembly.GetType("System.Data.SqlServerCe.SqlCeEngine")
        Catch ex As DbException
            message = ex.Message
            Return False
        Catch ex As ArgumentException
            message = ex.Message
            Return False
        Catch ex As IOException
            message = ex.Message
            Return False
        Catch ex As ConfigurationException
            message = ex.Message
            Return False
        Finally
            If Not factory Is Nothing Then
                factory = Nothing
            End If
        End Try

        Try
            engine = Activator.CreateInstance(engineType, connectionString)
            ' Compact gets an empty string argument and Repair gets an empty string plus 2; any
            ' other name, such as CreateDatabase, is called with no arguments.
            Select Case command
                Case "Compact"
                    CallByName(engine, command, CallType.Method, String.Empty)
                Case "Repair"
                    CallByName(engine, command, CallType.Method, String.Empty, 2)
                Case Else
                    CallByName(engine, command, CallType.Method)
            End Select

            Return True
        Catch ex As SystemException
            message = ex.Message
            Return False
        Finally
            ' Dispose runs late-bound in Finally, so the engine is released after both success and
            ' failure.
            If Not engine Is Nothing Then
                CallByName(engine, "Dispose", CallType.Method)
            End If

        End Try

    End Function

End Class
