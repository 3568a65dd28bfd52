' Export plugin that writes a CSV with no header and one line per transaction. Process hands the
' list and FileName to the base file writer, which calls TransactionConverter for each
' transaction; the account column comes from GetAccountNumber. FileName defaults to the user's
' Personal folder with today's date in the name. SettingsControlValid, the indexer and Error all
' check only that its folder exists, and the settings control is loaded by reflection from the
' WinUI assembly.
#Region " Imports "

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Export.Transactions.FinancialExport
Imports Calvefen.Vision.Platform.Core.Plugin
Imports Calvefen.Vision.Platform.Extensions

#End Region


Namespace Export.Transactions.FinancialExport.HandiSoft

	<Serializable()>
	Public Class FinancialTransactionExportDefinition
		Inherits FinancialTransactionExportDefinitionBase
		Implements IDataErrorInfo

		Public Overrides ReadOnly Property Name As String
			Get
				Return "HandiLedger"
			End Get
		End Property


#Region " Properties "

		Private _fileName As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), $"HandiSoftFinancialTransactionExportFile{Date.Today:yyyyMMdd}.csv")

		Public Property FileName As String
			Get
				Return _fileName
			End Get
			Set(value As String)
				_fileName = value
			End Set
		End Property

		''' <summary>
		''' if External account exists and is valid HandiLegder account format then use this account, else use our account number
		''' </summary>
		Private Function GetAccountNumber(Account As String, ExternalAccount As String) As String
			' The external account is used when it has non-dot characters and either has no dot
			' and is at most 4 characters with spaces removed, or has 1 to 4 characters before its
			' first dot and at most 3 after. For example, "1234.567" is used, "12345.1" falls back
			' to Account, and "." falls back because only dots remain.
			If ExternalAccount.Replace(".", String.Empty).Length > 0 AndAlso
				((ExternalAccount.Contains(".") AndAlso
				  ExternalAccount.Substring(0, ExternalAccount.IndexOf(".")).Length > 0 AndAlso
				  ExternalAccount.Substring(0, ExternalAccount.IndexOf(".")).Length <= 4 AndAlso
				  ExternalAccount.Substring(ExternalAccount.IndexOf(".") + 1).Length <= 3) OrElse
				 (Not ExternalAccount.Contains(".") AndAlso
				  ExternalAccount.Replace(" ", String.Empty).Length <= 4)) Then
				Return ExternalAccount
			Else
				Return Account
			End If
		End Function

		''' <summary>
		''' Returns "J" whatever type is passed.
		''' </summary>
		Private Function GetTransactionType(transactionType As String) As String
			Return "J"
		End Function

#End Region

#Region " Public Operations "

		Public Overrides Sub Process(ByVal Transactions As TransactionInfoList)
			ProcessToFile(Transactions, FileName)
		End Sub

		Public Overrides Function TransactionConverter(transaction As TransactionInfo) As String
			With transaction
				' Example: reference ab"c with debit 100 and credit 25 gives "ab""c",<short
				' date>,"<account>","J",75, with the date in the current culture's short format.
				Return $"""{DoubleQuotes(.Reference)}"",{ .TransactionDate.ToShortDateString()},""{GetAccountNumber(.AccountNumber, .ExternalAccountNumber)}"",""{GetTransactionType(.TransactionType)}"",{.DebitAmount - .CreditAmount}"
			End With
		End Function

		Public Overrides ReadOnly Property SettingsControl As Object
			Get
				' Created once on first read and cached. The field is not serialized, so a
				' deserialized copy creates it again.
				If _settingsControl Is Nothing Then
					Dim t As Type = Assembly.Load("Calvefen.Vision.WinUI").GetType("Calvefen.Vision.WinUI.Transaction.Export.HandisoftSettingsControl")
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
				Return Directory.Exists(directoryName)
			End Get
		End Property

		''' <summary>
		''' Only FileName is checked; every other column reports no error.
		''' </summary>
		Default Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
			Get

				Select Case columnName
					Case NameOf(FileName)
						Dim directoryName As String = Path.GetDirectoryName(FileName)
						If Not Directory.Exists(directoryName) Then
							Return $"The '{columnName.ToFriendlyName}' field must use a valid directory"
						End If

				End Select

				Return String.Empty

			End Get
		End Property


		Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
			Get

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
