Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms

Imports System.Configuration

Imports Csla
Imports Csla.Data
Imports System.Transactions
Imports System.Text
Imports Calvefen.Vision.Platform.Security

Namespace Core.Data

    ''' <summary>
    ''' Manages connections.
    ''' </summary>
    ''' <remarks>Concrete Class, Service Layer</remarks>
    Public Module ConnectionManager

        Private contextInfo As String = String.Format("{0}{1}{2}{1}{3}", "DECLARE @CONTEXT_INFO VARBINARY(128)", Environment.NewLine, _
                                    "SET @CONTEXT_INFO = CAST(@VALUE AS VARBINARY(128))", _
                                    "SET CONTEXT_INFO @CONTEXT_INFO")

        ''' <summary>
        ''' Connection test run through the CSLA data portal, so the open is tried wherever the
        ''' portal executes the command. IsValid stays False unless an open succeeds.
        ''' </summary>
        <Serializable()>
        Private Class ConnectionIsValidCommand
            Inherits CommandBase
            Private _connectionString As String
            Private _IsValid As Boolean = False
            Public ReadOnly Property IsValid As Boolean
                Get
                    Return _IsValid
                End Get
            End Property

            Public Sub New(connectionString As String)
                _connectionString = connectionString
            End Sub

            ''' <summary>
            ''' Opens and at once closes a connection. Only SqlException is swallowed, which leaves
            ''' IsValid False. Other errors, such as a malformed connection string rejected by the
            ''' SqlConnection constructor, propagate to the caller; CommonIsValid catches those.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                If Not String.IsNullOrWhiteSpace(_connectionString) Then
                    Try
                        Using cn As SqlConnection = New SqlConnection(_connectionString)
                            cn.Open()
                        End Using
                        _IsValid = True
                    Catch ex As SqlException
                    End Try
                End If
            End Sub
        End Class

        ''' <summary>
        ''' SetContextInfo writes only the first letter of the member name, never the numeric value.
        ''' Platform and PlatformOnMass both become "P" and differ only in the change-log flag, and
        ''' only when the licence has change log rights.
        ''' </summary>
        Public Enum ConnectionType
            Platform = 0
            PlatformOnMass = 1
            System = 5
            Import = 10
            MassUpdate = 15
            Conversion = 20
        End Enum

        ''' <summary>
        ''' Returns a reference-counted CSLA manager for the current principal's company connection
        ''' string; the caller must dispose it. Context info is written only when RefCount is 1,
        ''' meaning this call opened the connection, so nested callers inherit the first caller's
        ''' ConnectionType. On a SqlException, any manager already obtained is disposed, all pools
        ''' are cleared and the whole sequence is tried once more. A second failure propagates,
        ''' after disposing the manager if SetContextInfo was the step that failed.
        ''' </summary>
        Public Function GetCompanyManager(Optional ConnectionType As ConnectionType = ConnectionType.Platform) As ConnectionManager(Of SqlConnection)
            Dim mgr As ConnectionManager(Of SqlConnection) = Nothing
            Try
                mgr = ConnectionManager(Of SqlConnection).GetManager(Security.Principal.CurrentPrincipal.CompanyConnectionString, False)
                If (mgr.RefCount = 1) Then
                    SetContextInfo(mgr.Connection, ConnectionType)
                End If
                Return mgr
            Catch ex As SqlException
                If mgr IsNot Nothing Then mgr.Dispose()
                SqlConnection.ClearAllPools()
                mgr = ConnectionManager(Of SqlConnection).GetManager(Security.Principal.CurrentPrincipal.CompanyConnectionString, False)
                If (mgr.RefCount = 1) Then
                    Try
                        SetContextInfo(mgr.Connection, ConnectionType)
                    Catch
                        mgr.Dispose()
                        Throw
                    End Try
                End If
                Return mgr
            End Try
        End Function

        ''' <summary>
        ''' Throws an information exception when the common connection fails the cached
        ''' CommonIsValid test. Unlike GetCompanyManager it never writes context info. On a
        ''' SqlException it clears all pools and retries once.
        ''' </summary>
        Public Function GetCommonManager() As ConnectionManager(Of SqlConnection)
            If Not CommonIsValid() Then Throw New Platform.Core.Exception.CalvefenInformationException("Invalid Common Connection")
            Try
                Return ConnectionManager(Of SqlConnection).GetManager(CommonConnection, False)
            Catch ex As SqlException
                SqlConnection.ClearAllPools()
                Return ConnectionManager(Of SqlConnection).GetManager(CommonConnection, False)
            End Try
        End Function

        ''' <remarks>Bypasses the SetContextInfo.</remarks>
        Public Function GetManager(ConnectString As String) As ConnectionManager(Of SqlConnection)
            ' Same single retry after ClearAllPools as GetCommonManager, with no validity check.
            ' The caller owns disposal.
            Try
                Return ConnectionManager(Of SqlConnection).GetManager(ConnectString, False)
            Catch ex As SqlException
                SqlConnection.ClearAllPools()
                Return ConnectionManager(Of SqlConnection).GetManager(ConnectString, False)
            End Try
        End Function

        Public Function GetTransactionScope() As TransactionScope
            ' Defaults are a Required scope, the isolation level from
            ' Database.DefaultTransactionIsolationLevel and a 60 second timeout.
            Return GetTransactionScope(TransactionScopeOption.Required, Database.DefaultTransactionIsolationLevel, 60)
        End Function


        Public Function GetTransactionScope(scopeOption As TransactionScopeOption, isolationLevel As System.Transactions.IsolationLevel, timeoutInSeconds As Integer) As TransactionScope
            ' The seconds go through the hours/minutes/seconds TimeSpan constructor, so 90 becomes
            ' 1 minute 30 seconds.
            Return New TransactionScope(scopeOption, New TransactionOptions() With {.IsolationLevel = isolationLevel, .Timeout = New TimeSpan(0, 0, timeoutInSeconds)})
        End Function

        Public Function GetTransactionScope(scopeOption As TransactionScopeOption, timeoutInSeconds As Integer) As TransactionScope
            Return GetTransactionScope(scopeOption, Database.DefaultTransactionIsolationLevel, timeoutInSeconds)
        End Function

        Public Function CreateReportCommand(connection As SqlClient.SqlConnection, routineName As String) As SqlClient.SqlCommand
            ' Stored procedure command whose timeout is Database.DefaultReportCommandTimeOut, 300
            ' seconds.
            Return New SqlClient.SqlCommand(routineName, connection) With {.CommandTimeout = Database.DefaultReportCommandTimeOut, .CommandType = CommandType.StoredProcedure}
        End Function

        Public Function CreateAnalyticCommand(connection As SqlClient.SqlConnection) As SqlClient.SqlCommand
            ' Leaves CommandText unset and CommandType at its default of Text; the caller fills
            ' both before executing.
            Return New SqlClient.SqlCommand() With {.Connection = connection, .CommandTimeout = Database.DefaultReportCommandTimeOut}
        End Function

        ''' <summary>
        ''' Validity cache for the common connection. 0 means untested, -1 means tested and failed,
        ''' 1 means valid. It lives for the process until SetCommonConnection resets it to 0.
        ''' </summary>
        Private _commonState As Integer = 0
        Public Function CommonIsValid() As Boolean
            If String.IsNullOrWhiteSpace(CommonConnection) Then Return False
            If _commonState = 0 Then
                Try
                    ' Set to -1 before the test, so a plain failure stays cached and is not
                    ' retried on every call.
                    _commonState = -1
                    Dim result = DataPortal.Execute(Of ConnectionIsValidCommand)(New ConnectionIsValidCommand(CommonConnection))
                    If result.IsValid Then
                        _commonState = 1
                    End If
                Catch ex As System.Exception
                    ' An exception from the portal itself resets the state to untested, so the
                    ' next call tries again.
                    _commonState = 0
                End Try
            End If
            Return (_commonState = 1)
        End Function

        Private ReadOnly Property CommonConnectionString() As String
            Get
                Return _CommonConnectionString
            End Get
        End Property
        ''' <summary>
        ''' Filled only by SetCommonConnection in cloud mode.
        ''' </summary>
        Private _CommonConnectionString As String = ""
        ''' <summary>
        ''' Resolution order is as follows. First comes the principal's common connection string.
        ''' Next is the cloud-mode value. Then comes the "VisionCommon" entry of user.config, passed
        ''' through EncryptDecrypt. After that is the application config entry, returned as stored.
        ''' The last fallback is an empty string. Reaching the user.config step may create that file
        ''' from its template.
        ''' </summary>
        Public ReadOnly Property CommonConnection() As String
            Get
                If Principal.CurrentPrincipal IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Principal.CurrentPrincipal.CommonConnectionString) Then
                    Return Principal.CurrentPrincipal.CommonConnectionString
                ElseIf Not String.IsNullOrWhiteSpace(CommonConnectionString) Then
                    Return CommonConnectionString
                Else
                    Dim config As System.Configuration.Configuration = UserSettings
                    If config.ConnectionStrings.ConnectionStrings.Item("VisionCommon") IsNot Nothing Then
                        Return EncryptDecrypt(config.ConnectionStrings.ConnectionStrings.Item("VisionCommon").ConnectionString)
                    ElseIf (ConfigurationManager.ConnectionStrings.Item("VisionCommon") IsNot Nothing) Then
                        Return ConfigurationManager.ConnectionStrings.Item("VisionCommon").ConnectionString
                    Else
                        Return String.Empty
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' In non-cloud mode the value is written to user.config unchanged. The getter later runs
        ''' it through EncryptDecrypt, so what CommonConnection returns is
        ''' EncryptDecrypt(connectionString). Cloud mode keeps the value in memory only.
        ''' </summary>
        Public Sub SetCommonConnection(connectionString As String, Optional cloudMode As Boolean = False)
            If Not cloudMode Then
                Dim config As System.Configuration.Configuration = UserSettings
                If config.ConnectionStrings.ConnectionStrings.Item("VisionCommon") Is Nothing Then
                    config.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings("VisionCommon", connectionString))
                Else
                    config.ConnectionStrings.ConnectionStrings.Item("VisionCommon").ConnectionString = connectionString
                End If

                config.Save(ConfigurationSaveMode.Modified)
                ' Drops the cached connectionStrings section so later ConfigurationManager reads
                ' see the saved file.
                ConfigurationManager.RefreshSection("connectionStrings")
            Else
                _CommonConnectionString = connectionString
            End If

            ' Forces the next CommonIsValid call to test the new connection.
            _commonState = 0
        End Sub
        ''' <summary>
        ''' Walks the input from the last character to the first and XORs each character code with
        ''' the fixed key, so the output is reversed as well as altered. Example: "ab" yields
        ''' XOR('b') followed by XOR('a'). Applying it twice restores the input. Empty input gives
        ''' an empty string.
        ''' </summary>
        Public Function EncryptDecrypt(textToEncrypt As String) As String
            Static key As Integer = 129

            Dim sbEncryptEmAll As StringBuilder = New StringBuilder(textToEncrypt) _
            , sbEncryptEmAllFaster As StringBuilder = New StringBuilder(textToEncrypt.Length) _
            , ch As Char

            For i As Integer = textToEncrypt.Length - 1 To 0 Step -1
                ch = sbEncryptEmAll(i)
                ch = Convert.ToChar(Asc(ch) Xor key) ' XOR the current character
                sbEncryptEmAllFaster.Append(ch)
            Next

            Return sbEncryptEmAllFaster.ToString()
        End Function

        ''' <summary>
        ''' Empty only when there is no principal; otherwise it is whatever the principal holds.
        ''' Database parses its parts from this string.
        ''' </summary>
        Public ReadOnly Property CompanyConnection() As String
            Get
                If Principal.CurrentPrincipal IsNot Nothing Then
                    Return Principal.CurrentPrincipal.CompanyConnectionString
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns a fresh Configuration object on each call. Reading UserSettingFilePath first may
        ''' create the file.
        ''' </summary>
        Public ReadOnly Property UserSettings As System.Configuration.Configuration
            Get
                Dim cFileMap As New ExeConfigurationFileMap With {.ExeConfigFilename = UserSettingFilePath}
                Return ConfigurationManager.OpenMappedExeConfiguration(cFileMap, ConfigurationUserLevel.None)
            End Get
        End Property

        ''' <summary>
        ''' Replaces every occurrence of each Program Files path with the common application data
        ''' folder, for example "C:\Program Files\Vision" becomes "C:\ProgramData\Vision". The
        ''' "(x86)" variable comes first, so its longer path is replaced whole before the shorter
        ''' ProgramFiles path could match a prefix of it. Matching is case-sensitive.
        ''' </summary>
        Public Function ProgramFilesToCommon(folder As String) As String
            Dim replacement As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            For Each sPF As String In New String() {"ProgramFiles(x86)", "ProgramFiles", "ProgramW6432"}
                Dim sProgFiles As String = Environment.GetEnvironmentVariable(sPF)
                If Not String.IsNullOrWhiteSpace(sProgFiles) Then
                    folder = folder.Replace(sProgFiles, replacement)
                End If
            Next
            Return folder
        End Function

        Friend ReadOnly Property UserSettingFilePath As String
            Get
                ' The file lives in the assembly's folder remapped by ProgramFilesToCommon.
                Dim exePath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                Dim directoryPath As String = Path.GetDirectoryName(exePath)
                directoryPath = ProgramFilesToCommon(directoryPath)
                Dim userConfigFileName As String = "user.config"
                Dim userConfigFilePath As String = Path.Combine(directoryPath, userConfigFileName)

                ' On first use the directory is created and the file is seeded by saving
                ' userTemplate.config, read from the unmapped assembly folder.
                If (Not File.Exists(userConfigFilePath)) Then
                    If Not Directory.Exists(directoryPath) Then
                        Directory.CreateDirectory(directoryPath)
                    End If
                    Dim cFileMap As New ExeConfigurationFileMap With {.ExeConfigFilename = Path.Combine(Path.GetDirectoryName(exePath), "userTemplate.config")}
                    Dim prgConfig As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(cFileMap, ConfigurationUserLevel.None)
                    prgConfig.SaveAs(userConfigFilePath)
                End If

                Return userConfigFilePath
            End Get
        End Property

        ''' <summary>
        ''' Does nothing when there is no principal. The flag is "N" when the licence lacks change
        ''' log rights. It is "M" for Import, MassUpdate and PlatformOnMass, and "Y" otherwise.
        ''' </summary>
        Public Sub SetContextInfo(cn As SqlConnection, type As ConnectionType)
            If Principal.CurrentPrincipal Is Nothing Then
                Exit Sub
            End If
            Using cmd As SqlCommand = cn.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = contextInfo

                With cmd.Parameters
                    Dim changeLogFlag As String
                    If Not Licensing.LicenseRights.FeatureRights.HasChangeLog Then
                        changeLogFlag = "N"
                    Else
                        Select Case type
                            Case ConnectionType.Import, ConnectionType.MassUpdate, ConnectionType.PlatformOnMass
                                changeLogFlag = "M"
                            Case Else
                                changeLogFlag = "Y"
                        End Select
                    End If
                    ' Example: an authenticated user "admin" on an Import connection with change
                    ' log rights gives "[M][I]admin" followed by 128 spaces. An unauthenticated
                    ' identity is written as "System". The string travels as nvarchar, 2 bytes per
                    ' character, so the 128-byte CAST keeps its first 64 characters. The padding
                    ' guarantees all 128 bytes are filled.
                    .AddWithValue("@VALUE", String.Format("[{0}][{1}]{2}{3}", changeLogFlag, [Enum].GetName(GetType(ConnectionType), type).Substring(0, 1), If(Principal.CurrentPrincipal.Identity.IsAuthenticated, Principal.CurrentPrincipal.UserName, "System"), String.Empty.PadLeft(128, " "c)))
                End With
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Module

End Namespace
