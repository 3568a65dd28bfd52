Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.Transactions
Namespace Core.Data
	''' <summary>
	''' Database contains general information for database connectivity
	''' and company selection.
	''' </summary>
	''' <remarks>RootObject</remarks>
	<Serializable()>
	Public Class Database

#Region " Constants "

		''' <summary>
		''' Procedure names, parameter names and column names used by AddCompanyDatabaseToUser,
		''' RemoveCompanyDatabaseFromUser and Fetch.
		''' </summary>
		Private Class CONSTANTS
			Class STORED_PROCS
				Public Const ADD_COMPANY As String = "addCompany"
				Public Const REMOVE_COMPANY As String = "removeCompany"
			End Class


			Class SP_PARAMS
				Public Const DATABASE_NAME As String = "@DatabaseName"
				Public Const SERVER_NAME As String = "@ServerName"
				Public Const WINDOW_USER As String = "@WindowUser"
				Public Const CONNECTION_STRING As String = "@ConnectionString"
				Public Const LOOKUP As String = "@Lookup"
				Public Const APPSERVER_NAME As String = "@AppServerName"

				Public Const COMPANY_DATABASE_ID As String = "@CompanyDatabaseId"
				Public Const REMOVE_FROM_ALL_USERS As String = "@RemoveFromAllUsers"
			End Class


			Class DB_FIELDS
				Public Const DATABASE_NAME As String = "DatabaseName"
				Public Const SERVER_NAME As String = "ServerName"
				Public Const WINDOW_USER As String = "WindowUser"
				Public Const CONNECTION_STRING As String = "ConnectionString"
				Public Const COMPANY_DATABASE_ID As String = "CompanyDatabaseId"
			End Class
		End Class

#End Region

		Friend Const APPLICATION_KEY As String = "APPLICATION_KEY_PLACEHOLDER"
		Public Const DEFAULT_TRANSACTION_ISOLATION_LEVEL As TransactionIsolationLevel = TransactionIsolationLevel.ReadCommitted


		''' <summary>
		''' Builds "server.database", with any backslash in the server turned into a dot. For
		''' example "SRV\SQL1" with "Sales" gives "SRV.SQL1.Sales". It is empty when either part is
		''' missing.
		''' </summary>
		Public Shared ReadOnly Property CompanyDatabaseIdentifier() As String
			Get
				Dim database As String = CompanyDatabaseName()
				Dim server As String = CompanyServerName.Replace("\", ".")

				If database = String.Empty OrElse server = String.Empty Then
					Return String.Empty
				Else
					Return String.Format("{0}.{1}", server, database)
				End If
			End Get
		End Property

		''' <summary>
		''' Splits the company connection string on ';' and returns the text after the first segment
		''' starting with "DATABASE=". Keys match case-insensitively, but the value keeps its case:
		''' "Server=SRV;Database=Sales" gives "Sales". A space around '=', leading whitespace or an
		''' alias such as "Initial Catalog" is not recognised, and the result is then empty.
		''' </summary>
		Public Shared ReadOnly Property CompanyDatabaseName() As String
			Get
				Dim conArray() As String = ConnectionManager.CompanyConnection.Split(Char.Parse(";"))
				For i As Integer = conArray.GetLowerBound(0) To conArray.GetUpperBound(0)
					If conArray(i).ToUpper.StartsWith("DATABASE=") Then
						Return conArray(i).Substring(9)
					End If
				Next
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Same parsing with the "SERVER=" key, taking the text after its 7 characters; "Data
		''' Source" is not recognised.
		''' </summary>
		Public Shared ReadOnly Property CompanyServerName() As String
			Get
				Dim conArray() As String = ConnectionManager.CompanyConnection.Split(Char.Parse(";"))
				For i As Integer = conArray.GetLowerBound(0) To conArray.GetUpperBound(0)
					If conArray(i).ToUpper.StartsWith("SERVER=") Then
						Return conArray(i).Substring(7)
					End If
				Next
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Same parsing with the 8-character "USER ID=" key.
		''' </summary>
		Public Shared ReadOnly Property CompanyUserName() As String
			Get
				Dim conArray() As String = ConnectionManager.CompanyConnection.Split(Char.Parse(";"))
				For i As Integer = conArray.GetLowerBound(0) To conArray.GetUpperBound(0)
					If conArray(i).ToUpper.StartsWith("USER ID=") Then
						Return conArray(i).Substring(8)
					End If
				Next
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Same parsing with the "PASSWORD=" key. A password containing ';' is cut at that
		''' character by the split.
		''' </summary>
		Public Shared ReadOnly Property CompanyPassword() As String
			Get
				Dim conArray() As String = ConnectionManager.CompanyConnection.Split(Char.Parse(";"))
				For i As Integer = conArray.GetLowerBound(0) To conArray.GetUpperBound(0)
					If conArray(i).ToUpper.StartsWith("PASSWORD=") Then
						Return conArray(i).Substring(9)
					End If
				Next
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Same parsing as CompanyServerName, applied to the common connection string.
		''' </summary>
		Public Shared ReadOnly Property CommonServerName() As String
			Get
				Dim conArray() As String = ConnectionManager.CommonConnection.Split(Char.Parse(";"))
				For i As Integer = conArray.GetLowerBound(0) To conArray.GetUpperBound(0)
					If conArray(i).ToUpper.StartsWith("SERVER=") Then
						Return conArray(i).Substring(7)
					End If
				Next
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Same parsing as CompanyDatabaseName, applied to the common connection string.
		''' </summary>
		Public Shared ReadOnly Property CommonDatabaseName() As String
			Get
				Dim conArray() As String = ConnectionManager.CommonConnection.Split(Char.Parse(";"))
				For i As Integer = conArray.GetLowerBound(0) To conArray.GetUpperBound(0)
					If conArray(i).ToUpper.StartsWith("DATABASE=") Then
						Return conArray(i).Substring(9)
					End If
				Next
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' For example "SRV.Sales_42". With no company connection the result is "_42".
		''' </summary>
		Public Shared Function BuildDBModuleIdentifier(ByVal id As String) As String
			Return CompanyDatabaseIdentifier & "_" & id
		End Function

		''' <summary>
		''' Maps the CSLA application setting onto System.Transactions. Any value not listed here
		''' falls through to Serializable.
		''' </summary>
		Public Shared Function DefaultTransactionIsolationLevel() As System.Transactions.IsolationLevel
			Select Case ApplicationContext.DefaultTransactionIsolationLevel
				Case TransactionIsolationLevel.ReadCommitted
					Return System.Transactions.IsolationLevel.ReadCommitted
				Case TransactionIsolationLevel.ReadUncommitted
					Return System.Transactions.IsolationLevel.ReadUncommitted
				Case TransactionIsolationLevel.RepeatableRead
					Return System.Transactions.IsolationLevel.RepeatableRead
				Case Else
					Return System.Transactions.IsolationLevel.Serializable
			End Select
		End Function

		''' <summary>
		''' Compared with the first four characters of the server's product version, parsed as a
		''' decimal.
		''' </summary>
		Public Const MIN_DATABASE_VERSION As Decimal = 11D

        ''' <summary>
        ''' In seconds; CreateReportCommand and CreateAnalyticCommand apply it.
        ''' </summary>
        Private Const DEFAULT_REPORT_COMMAND_TIMEOUT As Integer = 300
        Public Shared ReadOnly Property DefaultReportCommandTimeOut As Integer
            Get
                Return DEFAULT_REPORT_COMMAND_TIMEOUT
            End Get
        End Property

		Private Const DEFAULT_EXTENDED_COMMAND_TIMEOUT As Integer = 60
		Public Shared ReadOnly Property DefaultExtendedCommandTimeOut As Integer
			Get
				Return DEFAULT_EXTENDED_COMMAND_TIMEOUT
			End Get
		End Property

        Public Shared Function CorrectCommonDatabaseServerVersion() As Boolean
            ' Opens its own manager and disposes it on return.
            Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCommonManager
                Return CorrectDatabaseServerVersion(mgr)
            End Using
        End Function

		Public Shared Function CorrectCompanyDatabaseServerVersion() As Boolean
			' Uses the company manager, so it also writes context info if it opens the connection.
			Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager
				Return CorrectDatabaseServerVersion(mgr)
			End Using
		End Function

        ''' <summary>
        ''' LEFT(…,4) turns "11.0.2100.60" into "11.0", which passes against 11. "10.50.1600.1"
        ''' becomes "10.5" and fails. Only parse and cast errors map to False; SQL errors propagate.
        ''' </summary>
        Private Shared Function CorrectDatabaseServerVersion(mgr As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection)) As Boolean
            Try
                Using cmd As SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT LEFT(CAST(SERVERPROPERTY('productversion') as varchar), 4)"
                    Return Convert.ToDecimal(cmd.ExecuteScalar, System.Globalization.CultureInfo.InvariantCulture) >= MIN_DATABASE_VERSION
                End Using
            Catch ex As System.Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                Return False
            End Try
        End Function

        Public Shared ReadOnly Property DatabaseVersion As String
            Get
                Return ScalarCommand.Execute(Of String)("SELECT @@VERSION")
            End Get
        End Property
        Public Shared ReadOnly Property DatabaseSizeGB As Integer
            Get
                ' sys.master_files counts size in 8 KB pages, so size*8/1024 gives whole MB per
                ' file. That is summed over the company database's non-log files, and \ 1000
                ' truncates to GB. Example: 2,560,000 pages gives 20,000 MB, which becomes 20.
                Return ScalarCommand.Execute(Of System.Int32)("SELECT SUM((size*8)/1024) SizeMB FROM sys.master_files WHERE DB_NAME(database_id) = @DatabaseName AND type_desc <> 'LOG'", "@DatabaseName", CompanyDatabaseName) \ 1000
            End Get
        End Property

		''' <summary>
		''' Counts distinct registered company databases for the current app server name, leaving
		''' out the given server/database pair. A row is counted only when its CompanyDatabaseId and
		''' CompanyDatabaseKey satisfy the arithmetic condition in the query. Because it runs
		''' through the data portal, GetComputerName reflects the portal's execution location.
		''' </summary>
		<Serializable()> _
		Private Class CompanyDatabaseCountCommand
			Inherits CommandBase

			Private _Count As Integer = 0
			Private _server As String = ""
			Private _database As String = ""

			Public ReadOnly Property Count As Integer
				Get
					Return _Count
				End Get
			End Property

			Public ReadOnly Property Server As String
				Get
					Return _server
				End Get
			End Property

			Public ReadOnly Property DBName As String
				Get
					Return _database
				End Get
			End Property

			Public Sub New(Server As String, Database As String)
				_server = Server
				_database = Database
			End Sub

			''' <summary>
			''' _Count stays 0 if the query returns no row.
			''' </summary>
			Protected Overrides Sub DataPortal_Execute()
				Using cmn As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCommonManager()
					Using cmd As SqlCommand = cmn.Connection.CreateCommand
						cmd.CommandText = "SELECT COUNT(DISTINCT servername + databasename) FROM CompanyDatabases " & _
										  "WHERE AppServerName = @AppServerName " & _
										  "AND (([CompanyDatabaseId] + 100 - CompanyDatabaseKey) % 17) = 0 AND not(servername = @ServerName AND databasename = @DatabaseName)"
						With cmd
							.Parameters.AddWithValue("@AppServerName", GetComputerName)
							.Parameters.AddWithValue("@ServerName", Server)
							.Parameters.AddWithValue("@DatabaseName", DBName)
							.CommandType = CommandType.Text
						End With
						Using dr As SqlDataReader = cmd.ExecuteReader
							If dr.Read Then
								_Count = Convert.ToInt32(dr(0))
							End If
						End Using
					End Using
				End Using
			End Sub
		End Class

		Public Shared Function CompanyDatabaseCount() As Integer
			' Empty server and database exclude no real row, so this counts every qualifying
			' database.
			Dim cmd As CompanyDatabaseCountCommand = DataPortal.Execute(New CompanyDatabaseCountCommand("", ""))
			Return cmd.Count
		End Function

		Public Shared Function CompanyDatabaseCount(Server As String, Database As String) As Integer
			Dim cmd As CompanyDatabaseCountCommand = DataPortal.Execute(New CompanyDatabaseCountCommand(Server, Database))
			Return cmd.Count
		End Function

		Public Shared Function CompanyDatabaseNumberReached() As Boolean
			' True when the licensed company limit is no larger than the count, meaning there is
			' no room for another. With a limit of 5, a count of 5 makes this true while
			' CompanyDatabaseNumberExceeded is false; a count of 6 makes both true.
			Return SiteLicense.GetInValidatedSiteLicense.Limits.NumberOfCompanies <= CompanyDatabaseCount()
		End Function

		Public Shared Function CompanyDatabaseNumberReached(Server As String, Database As String) As Boolean
			' The count leaves out this server/database, so a pair that is already registered does
			' not count against its own re-add.
			Return SiteLicense.GetInValidatedSiteLicense.Limits.NumberOfCompanies <= CompanyDatabaseCount(Server, Database)
		End Function

		Public Shared Function CompanyDatabaseNumberExceeded() As Boolean
			Return SiteLicense.GetInValidatedSiteLicense.Limits.NumberOfCompanies < CompanyDatabaseCount()
		End Function

		Public Shared Sub AddCompanyDatabaseToUser(ByVal ServerName As String, ByVal DatabaseName As String, ByVal ConnectionString As String, Optional Lookup As Boolean = False)
			' Returns silently without adding when the limit is reached; callers get no error.
			If CompanyDatabaseNumberReached(ServerName, DatabaseName) Then Exit Sub

			Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCommonManager()

				Using cmd As SqlCommand = mgr.Connection.CreateCommand

					cmd.CommandText = CONSTANTS.STORED_PROCS.ADD_COMPANY
					cmd.CommandType = CommandType.StoredProcedure

					With cmd

						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.SERVER_NAME, ServerName)
						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.DATABASE_NAME, DatabaseName)
						' The process's Windows user name and the app server name are what
						' getCompanyList later filters on via WindowUser.
						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.WINDOW_USER, Environment.UserName)
						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.CONNECTION_STRING, ConnectionString)
						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.APPSERVER_NAME, GetComputerName)
						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.LOOKUP, Lookup)

						.ExecuteNonQuery()

					End With

				End Using
			End Using
		End Sub

		''' <summary>
		''' RemoveFromAllUsers is passed straight to the stored procedure, which decides its effect.
		''' </summary>
		Public Shared Sub RemoveCompanyDatabaseFromUser(ByVal CompanyDatabaseId As Integer, Optional RemoveFromAllUsers As Boolean = False)

			Using mgr As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCommonManager()

				Using cmd As SqlCommand = mgr.Connection.CreateCommand

					cmd.CommandText = CONSTANTS.STORED_PROCS.REMOVE_COMPANY
					cmd.CommandType = CommandType.StoredProcedure

					With cmd

						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.COMPANY_DATABASE_ID, CompanyDatabaseId)
						.Parameters.AddWithValue(CONSTANTS.SP_PARAMS.REMOVE_FROM_ALL_USERS, RemoveFromAllUsers)

						.ExecuteNonQuery()

					End With

				End Using
			End Using
		End Sub

		''' <summary>
		''' Returns "_DIRECT" when CSLA reports the client execution location, otherwise this
		''' machine's name. Registration and counting both use it, so they must agree.
		''' </summary>
		Private Shared Function GetComputerName() As String
			If Csla.ApplicationContext.ExecutionLocation = Csla.ApplicationContext.ExecutionLocations.Client Then
				Return "_DIRECT"
			Else
				Return My.Computer.Name
			End If
		End Function

		''' <summary>
		''' Creates an object from the current row of a data reader
		''' </summary>
		''' <remarks>Restricted to internal.  Cannot be called directly by the layer itself</remarks>
		Friend Sub New(ByVal dr As SqlDataReader)
			Fetch(dr)
		End Sub

		''' <summary>
		''' Columns are read by name, so their order does not matter. GetInt32 and GetString throw
		''' on DBNull, so every one of these columns must be non-null.
		''' </summary>
		Private Sub Fetch(ByVal dr As SqlDataReader)
			With dr
				_companyDatabaseId = .GetInt32(.GetOrdinal(CONSTANTS.DB_FIELDS.COMPANY_DATABASE_ID))
				_serverName = .GetString(.GetOrdinal(CONSTANTS.DB_FIELDS.SERVER_NAME))
				_databaseName = .GetString(.GetOrdinal(CONSTANTS.DB_FIELDS.DATABASE_NAME))
				_connectionString = .GetString(.GetOrdinal(CONSTANTS.DB_FIELDS.CONNECTION_STRING))
				_windowUser = .GetString(.GetOrdinal(CONSTANTS.DB_FIELDS.WINDOW_USER))
			End With
		End Sub



#Region " Instance Properties "

		Private _companyDatabaseId As Integer
		Public ReadOnly Property CompanyDatabaseId() As Integer
			Get
				Return _companyDatabaseId
			End Get
		End Property

		Private _serverName As String
		Public ReadOnly Property ServerName() As String
			Get
				Return _serverName
			End Get
		End Property

		Private _databaseName As String
		Public ReadOnly Property DatabaseName() As String
			Get
				Return _databaseName
			End Get
		End Property

		Private _windowUser As String
		Public ReadOnly Property WindowUser() As String
			Get
				Return _windowUser
			End Get
		End Property

		Private _connectionString As String
		Public ReadOnly Property ConnectionString() As String
			Get
				Return _connectionString
			End Get
		End Property

		''' <summary>
		''' For example "SRV.Sales". Unlike CompanyDatabaseIdentifier, a backslash in the server
		''' name is kept.
		''' </summary>
		Public ReadOnly Property DisplayName() As String
			Get
				Return _serverName & "." & _databaseName
			End Get
		End Property

#End Region

	End Class

End Namespace
