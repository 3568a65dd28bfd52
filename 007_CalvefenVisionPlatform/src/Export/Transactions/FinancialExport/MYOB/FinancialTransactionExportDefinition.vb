' Export plugin that writes a CSV whose first line is the quoted ClientCode, followed by one
' 13-field journal line per transaction. Process passes FileName to the base writer, which calls
' the WriteHeader override and then TransactionConverter for each transaction. ContraAccount and
' ClientCode must be non-blank and FileName's folder must exist. SettingsControlValid, the indexer
' and Error each enforce this, and the settings control is loaded by reflection.
#Region " Imports "

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Export.Transactions.FinancialExport
Imports Calvefen.Vision.Platform.Core.Plugin
Imports Calvefen.Vision.Platform.Extensions

#End Region


Namespace Export.Transactions.FinancialExport.MYOB

	<Serializable()>
	Public Class FinancialTransactionExportDefinition
		Inherits FinancialTransactionExportDefinitionBase
		Implements IDataErrorInfo

		Public Overrides ReadOnly Property Name As String
			Get
				Return "MYOB"
			End Get
		End Property

#Region " Properties "

		Private _contraAccount As String = String.Empty
		Public Property ContraAccount As String
			Get
				Return _contraAccount
			End Get
			Set(value As String)
				_contraAccount = value
			End Set
		End Property

		Private _clientCode As String = String.Empty
		Public Property ClientCode As String
			Get
				Return _clientCode
			End Get
			Set(value As String)
				_clientCode = value
			End Set
		End Property

		''' <summary>
		''' Defaults to the user's Personal folder, with today's date in yyyyMMdd form in the file
		''' name.
		''' </summary>
		Private _fileName As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), $"MYOBFinancialTransactionExportFile{Date.Today:yyyyMMdd}.csv")
		Public Property FileName As String
			Get
				Return _fileName
			End Get
			Set(value As String)
				_fileName = value
			End Set
		End Property

#End Region

#Region " Public Operations "

		Public Overrides Sub Process(ByVal Transactions As TransactionInfoList)
			ProcessToFile(Transactions, FileName)
		End Sub

		Public Overrides Function TransactionConverter(transaction As TransactionInfo) As String
			With transaction
				' The account column uses the external account unless it is blank, with no format
				' check. Example: debit 40 and credit 100 give an amount field of -60, written
				' after a space. It is followed by a fixed 1, the quoted description, the quoted
				' ContraAccount, "N" and three zeros.
				Return $"""{ .TransactionDate.ToShortDateString()}"",""Jnl"",""JNL"",""{DoubleQuotes(.Reference)}"",""{If(String.IsNullOrWhiteSpace(.ExternalAccountNumber), .AccountNumber, .ExternalAccountNumber)}"", {.DebitAmount - .CreditAmount}, {1},""{DoubleQuotes(.Description)}"",""{ContraAccount}"",""N"",0,0,0"
			End With
		End Function

		Protected Overrides Sub WriteHeader(sw As StreamWriter)
			' Written before any transaction line, so the file starts with the client code even
			' when the list is empty.
			sw.WriteLine($"""{ClientCode}""")
		End Sub

		Public Overrides ReadOnly Property SettingsControl As Object
			Get
				' Created once on first read and cached; a deserialized copy loads it again
				' because the field is not serialized.
				If _settingsControl Is Nothing Then
					Dim t As Type = Assembly.Load("Calvefen.Vision.WinUI").GetType("Calvefen.Vision.WinUI.Transaction.Export.MYOBSettingsControl")
					_settingsControl = Activator.CreateInstance(t)
				End If
				Return _settingsControl
			End Get
		End Property

		<NonSerialized()>
		Private _settingsControl As Object

		Public Overrides ReadOnly Property SettingsControlValid As Boolean
			Get
				Dim directoryName As String = Path.GetDirectoryName(FileName)
				' All three conditions must hold; the indexer and Error give the message for
				' whichever one fails.
				Return (Not String.IsNullOrWhiteSpace(ClientCode)) AndAlso
							(Not String.IsNullOrWhiteSpace(ContraAccount)) AndAlso
							Directory.Exists(directoryName)
			End Get
		End Property

		Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
			Get

				Select Case columnName
					Case NameOf(ContraAccount)
						If String.IsNullOrWhiteSpace(ContraAccount) Then Return $"The '{columnName.ToFriendlyName}' field cannot be empty or blanks"
					Case NameOf(ClientCode)
						If String.IsNullOrWhiteSpace(ClientCode) Then Return $"The '{columnName.ToFriendlyName}' field cannot be empty or blanks"
					Case NameOf(FileName)
						Dim directoryName As String = Path.GetDirectoryName(FileName)
						If Not Directory.Exists(directoryName) Then
							Return $"The '{columnName.ToFriendlyName}' field must use a valid directory"
						End If

				End Select

				Return String.Empty

			End Get
		End Property


		''' <summary>
		''' Reports only the first failure, checking ContraAccount, then ClientCode, then the
		''' folder.
		''' </summary>
		Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
			Get

				If String.IsNullOrWhiteSpace(ContraAccount) Then Return $"The '{NameOf(ContraAccount).ToFriendlyName}' field cannot be empty or blanks"
				If String.IsNullOrWhiteSpace(ClientCode) Then Return $"The '{NameOf(ClientCode).ToFriendlyName}' field cannot be empty or blanks"

				Dim directoryName As String = Path.GetDirectoryName(FileName)
				If Not Directory.Exists(directoryName) Then
					Return $"The '{NameOf(FileName).ToFriendlyName}' field must use a valid directory"
				End If

				Return String.Empty

			End Get
		End Property

#End Region

	End Class

End Namespace
