' Base for financial transaction export plugins. A subclass names itself, supplies a settings
' control and turns one transaction into one text line, and ProcessToFile writes those lines to a
' file. ProcessToFile checks that the target folder exists and converts the whole list. SaveFile
' then writes the WriteHeader output followed by one line per transaction.
#Region " Imports "

Imports System.IO
Imports System.Security.AccessControl

#End Region


Namespace Export.Transactions.FinancialExport
	<Serializable()>
	Public MustInherit Class FinancialTransactionExportDefinitionBase

		Public MustOverride ReadOnly Property Name As String
		Public MustOverride Sub Process(ByVal Transations As TransactionInfoList)
		Public MustOverride Function TransactionConverter(ByVal transaction As TransactionInfo) As String
		Public MustOverride ReadOnly Property SettingsControl As Object
		Public MustOverride ReadOnly Property SettingsControlValid As Boolean


#Region " Properties "

		''' <summary>
		''' The concrete type's full name; FinancialTransactionExport matches PluginId against this
		''' value.
		''' </summary>
		Public ReadOnly Property Id As String
			Get
				Return Me.GetType.FullName
			End Get
		End Property

		Protected Overridable ReadOnly Property SaveFileName As String
			Get
				Return $"FinancialTransactionExportFile{Date.Today:yyyyMMdd}.csv"
			End Get
		End Property

		Protected Overridable ReadOnly Property SaveDialogFileFilter As String
			Get
				Return "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
			End Get
		End Property

		Protected Overridable ReadOnly Property FileDirectory As String
			Get
				Return System.Environment.CurrentDirectory
			End Get
		End Property

#End Region

#Region " Methods "

		Protected Sub ProcessToFile(ByVal Transactions As TransactionInfoList, ByVal FileName As String)
			If Not Directory.Exists(Path.GetDirectoryName(FileName)) Then
				Throw New DirectoryNotFoundException($"The directory: {Path.GetDirectoryName(FileName)} does not exist")
			End If
			Dim folderInfo As DirectorySecurity = Directory.GetAccessControl(Path.GetDirectoryName(FileName))
			If File.Exists(FileName) Then
				Dim fileInfo As FileSecurity = File.GetAccessControl(FileName)
			End If
			' Every line is converted before the file is opened, so a converter exception leaves
			' any existing file untouched.
			SaveFile(Transactions.ToList.ConvertAll(Of String)(AddressOf TransactionConverter), FileName)
		End Sub

		Private Sub SaveFile(ByVal Lines As List(Of String), ByVal FileName As String)

			' FileMode.Create overwrites an existing file of the same name.
			Using fs As New FileStream(FileName, FileMode.Create)

				Using sw As New StreamWriter(fs)
					WriteHeader(sw)
					For Each line In Lines
						sw.WriteLine(line)
					Next
				End Using

			End Using

		End Sub

		''' <summary>
		''' Plugin lists show each plugin by its Name.
		''' </summary>
		Public Overrides Function ToString() As String
			Return Name
		End Function

		''' <summary>
		''' Writes nothing by default; a subclass overrides it to put a header before the lines.
		''' </summary>
		Protected Overridable Sub WriteHeader(sw As StreamWriter)

		End Sub

		''' <summary>
		''' Doubles the quotes inside a value written between quotes; Nothing stays Nothing.
		''' </summary>
		Protected Shared Function DoubleQuotes(value As String) As String
			If value Is Nothing Then Return Nothing
			Return value.Replace("""", """""")
		End Function

#End Region

	End Class
End Namespace
