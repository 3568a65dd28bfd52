' Builds a bank EFT file from a chosen set of cashbook transaction lines and, unless it is a test
' run, records the transfer in the database. The object is only created through NewObject and
' saved through the data portal insert; fetch, update and delete throw. Setting BankId fires the
' BankChanged rule, which derives the file name from the bank's layout template and loads
' candidate lines for the StartDate to EndDate range; the user then toggles Include on those
' lines. On insert the included line ids go to BankTransferData, and the result is formatted
' through header, line and footer layouts compiled into one DynamicAssembly and written to
' FullFilePath as ASCII.
Imports Csla
Imports System.IO
Imports System.Linq.Expressions
Imports System.Text
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Cashbook.Transaction

    ''' <summary>
    ''' Serializable so the CSLA data portal can move the object between client and server.
    ''' </summary>
    <Serializable>
    Public Class BankTransfer
        Inherits CalvefenBusinessBase(Of BankTransfer)

#Region " DATA SECTION "

#Region " Property Info Setup "

        ''' <summary>
        ''' Each field registers a CSLA managed property; SetProperty runs rules and change
        ''' tracking, while LoadProperty writes the value without running validation rules.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.Id)
        Private Shared ReadOnly _BankIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.BankId)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Function(c) c.EndDate)
        Private Shared ReadOnly _TestRunProperty As PropertyInfo(Of Boolean) = RegisterProperty(Function(c) c.TestRun)
        Private Shared ReadOnly _FileNameProperty As PropertyInfo(Of String) = RegisterProperty(Function(c) c.FileName)
        Private Shared ReadOnly _FileFolderProperty As PropertyInfo(Of String) = RegisterProperty(Function(c) c.FileFolder)
        Private Shared ReadOnly _FileExtensionProperty As PropertyInfo(Of String) = RegisterProperty(Function(c) c.FileExtension)
        Private Shared ReadOnly _BatchDateProperty As PropertyInfo(Of Date) = RegisterProperty(Function(c) c.BatchDate)
        Private Shared ReadOnly _BatchReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Function(c) c.BatchReference)
        ''' <summary>
        ''' TransactionLines stays Nothing until BankChanged or ReloadList sets it, which is why
        ''' DataPortal_Insert checks for Nothing before reading it.
        ''' </summary>
        Private Shared ReadOnly _TransactionLinesProperty As PropertyInfo(Of BankTransferLineList) = RegisterProperty(Function(c) c.TransactionLines)

#End Region

#Region "Persisted Properties"

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required> Public Property BankId As Integer
            Get
                Return GetProperty(_BankIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_BankIdProperty, value)
            End Set
        End Property

        <Required> Public Property StartDate As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        <Required> Public Property EndDate As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Public Property TestRun As Boolean
            Get
                Return GetProperty(_TestRunProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_TestRunProperty, value)
            End Set
        End Property

        <Required> Public Property FileName As String
            Get
                Return GetProperty(_FileNameProperty)
            End Get
            Set(value As String)
                SetProperty(_FileNameProperty, value)
            End Set
        End Property

        <Required> Public Property FileFolder As String
            Get
                Return GetProperty(_FileFolderProperty)
            End Get
            Set(value As String)
                SetProperty(_FileFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded by BankChanged from BankDetail.FileLayoutFileName, the same template the file
        ''' name is built from, and never set by callers.
        ''' </summary>
        Public ReadOnly Property FileExtension As String
            Get
                Return GetProperty(_FileExtensionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Used by the FileExists rule, the write in DataPortal_Insert and the read-back in
        ''' AddBankTransferRecord, so all three refer to the same file.
        ''' </summary>
        Public ReadOnly Property FullFilePath() As String
            Get
                Return Path.Combine(FileFolder, FileName)
            End Get
        End Property

        <Required> Public Property BatchDate As Date
            Get
                Return GetProperty(_BatchDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_BatchDateProperty, value)
            End Set
        End Property

        <StringLength(25)> Public Property BatchReference As String
            Get
                Return GetProperty(_BatchReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_BatchReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Not stored on the object; each access looks the detail up in the shared cache by the
        ''' current BankId, so it follows BankId changes.
        ''' </summary>
        Public ReadOnly Property BankDetail As BankAccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of BankAccountDetailInfo)(BankId)
            End Get
        End Property

        Public ReadOnly Property BankLayoutDetail As BankLayoutDetailInfo
            Get
                Return BankDetail.FileLayout
            End Get
        End Property

        Public ReadOnly Property TransactionLines As BankTransferLineList
            Get
                Return GetProperty(_TransactionLinesProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods 
        End Sub

#End Region

#Region " Factory Methods "

        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return CanAccess()
            End Get
        End Property

        ''' <summary>
        ''' FileName cannot be written while BankId is 0, since its value comes from the chosen
        ''' bank's layout; BatchReference is writable only when that layout uses a batch reference,
        ''' and this check reads BankLayoutDetail, so it goes through BankDetail for the current
        ''' bank.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_FileNameProperty.Name) AndAlso BankId = 0 Then Return False
            If propertyName.Equals(_BatchReferenceProperty.Name) Then Return BankLayoutDetail.UseBatchReference

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Going through the data portal makes DataPortal_Create set the defaults; the private
        ''' constructor keeps callers from skipping it.
        ''' </summary>
        Public Shared Function NewObject() As BankTransfer
            Return DataPortal.Create(Of BankTransfer)()
        End Function

#End Region

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()


            'Setup Defaults
            LoadProperty(_BatchDateProperty, Date.Today)
            ' Defaults are loaded without running rules, so BankChanged does not fire here; the
            ' date range starts and ends on the user's system date.
            LoadProperty(_BatchReferenceProperty, String.Empty)
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' TestRun defaults to True, so a save writes the file but does not record the transfer
            ' unless the user clears this flag.
            LoadProperty(_TestRunProperty, True)

            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of BankTransfer, Integer))
            Throw New NotImplementedException("Bank transfers are never fetched only created")
        End Sub

        ''' <summary>
        ''' Database work during the insert runs inside a TransactionScope; the second attribute
        ''' argument sets its timeout in seconds.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 300)>
        Protected Overrides Sub DataPortal_Insert()

            ' linesToProcess stays Nothing when no lines are loaded and becomes an empty list when
            ' lines exist but none are included; for lines with ids 10 to 14 where only 11 and 13
            ' are included, it holds {11, 13}.
            Dim linesToProcess As List(Of Integer) = Nothing
            If TransactionLines IsNot Nothing AndAlso TransactionLines.Count > 0 Then
                linesToProcess = TransactionLines.Where(Function(obj) obj.Include = True).Select(Function(obj1) obj1.Id).ToList
            End If

            Dim Result = BankTransferData.GetList(BankId, BatchReference, BatchDate, linesToProcess)

            ' An empty result stops the save with a warning before any layout is loaded or any
            ' file is written.
            If Result.Count = 0 Then Throw New CalvefenWarningException("There are no transactions to process!")
            Dim BankHeaders As BankLayoutInfoList = BankLayoutInfoList.GetList(BankDetail.FileLayout.Id, BankLayoutInfoList.FormatType.Header)
            Dim BankLine As BankLayoutInfoList = BankLayoutInfoList.GetList(BankDetail.FileLayout.Id, BankLayoutInfoList.FormatType.Line)
            Dim BankFooters As BankLayoutInfoList = BankLayoutInfoList.GetList(BankDetail.FileLayout.Id, BankLayoutInfoList.FormatType.Footer)

            ' All three layout lists add their formatting code to one DynamicAssembly, which is
            ' compiled once after all have added to it and before any header or line text is
            ' produced.
            Dim Formatting = New DynamicAssembly
            BankHeaders.BuildFormatter(Formatting)
            BankLine.BuildFormatter(Formatting)
            BankFooters.BuildFormatter(Formatting)

            Formatting.CompileOrThrow()
            ' Record counts are the number of distinct Level values in each layout, not the number
            ' of layout entries: header entries at levels 1, 1 and 2 give a HeaderRecordCount of
            ' 2.
            Result.HeaderRecordCount = (From h In BankHeaders Select h.Level Distinct).Count
            Result.FooterRecordCount = (From h In BankFooters Select h.Level Distinct).Count
            Result.LineRecordCount = (From h In BankLine Select h.Level Distinct).Count

            ' Output order is header text, then one block per data line in Result order, then
            ' footer text; the footer list is rendered through GetHeaderText with the whole
            ' Result, as the header is.
            Dim strResult = New StringBuilder
            strResult.Append(BankHeaders.GetHeaderText(Result))
            For Each bl As BankTransferDataLine In Result
                strResult.Append(BankLine.GetLineText(Result, bl))
            Next
            strResult.Append(BankFooters.GetHeaderText(Result))

            ' WriteAllText overwrites an existing file, which is why FileExists only warns; ASCII
            ' encoding replaces any character outside that range with a question mark.
            File.WriteAllText(FullFilePath, strResult.ToString(), Encoding.ASCII)

            ' A live run stores the written file and its cashbook line ids; a test run calls
            ' MarkNew so the object stays new and can be saved again, leaving only the file on
            ' disk.
            If Not TestRun Then
                AddBankTransferRecord(Result.Select(Function(l) l.CashbookLineId).ToList)
            Else
                MarkNew()
            End If

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Throw New NotImplementedException("Bank transfers are not updated, only inserted")
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of BankTransfer, Integer))
            Throw New NotImplementedException("Bank transfers are not deleted")
        End Sub

#End Region

#Region "Update Methods"

        ''' <summary>
        ''' Reads the file back from disk so the stored bytes match exactly what was written, so it
        ''' must run after the write in DataPortal_Insert.
        ''' </summary>
        Private Sub AddBankTransferRecord(cashbookLines As List(Of Integer))
            Try
                Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cn.Connection.CreateCommand
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[cb].[addBankTransfer]"
                        cmd.Parameters.AddWithValue("@BankAccountId", BankId)
                        cmd.Parameters.AddWithValue("@FileData", File.ReadAllBytes(FullFilePath))
                        cmd.Parameters.AddWithValue("@FileName", FileName)
                        cmd.Parameters.AddTableParameter("@TransferLines", cashbookLines)
                        cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch e As SqlClient.SqlException
                ' On a database failure the just-written file is deleted so no file is left
                ' without its record; an IOException during that cleanup is swallowed so the
                ' SqlException is what the caller sees.
                Try
                    If File.Exists(FullFilePath) Then File.Delete(FullFilePath)
                Catch exIO As IOException
                    'nothing
                End Try
                ' A bare Throw rethrows the SqlException with its original stack trace.
                Throw
            End Try
        End Sub


#End Region

        Public Sub UnSelectAll()
            ' ToList materializes the matching lines before Include is changed, so the filter is
            ' not re-evaluated while lines are being modified.
            TransactionLines.Where(Function(o) o.Include = True).ToList().ForEach(Sub(o) o.Include = False)
        End Sub

        Public Sub SelectAll()
            TransactionLines.Where(Function(o) o.Include = False).ToList().ForEach(Sub(o) o.Include = True)
        End Sub

        ''' <summary>
        ''' Replaces the whole list for the current bank and date range, so lines loaded earlier,
        ''' along with their Include choices, are discarded.
        ''' </summary>
        Public Sub ReloadList()
            SetProperty(_TransactionLinesProperty, BankTransferLineList.GetList(BankId, StartDate, EndDate))
        End Sub

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' BankChanged has default priority, so on a BankId change it runs before
            ' BankLayoutValid, which is registered at priority 1.
            ValidationRules.AddRule(Of BankTransfer)(AddressOf BankChanged, _BankIdProperty)
            ValidationRules.AddRule(Of BankTransfer)(AddressOf BankLayoutValid, _BankIdProperty, 1)
            ValidationRules.AddRule(Of BankTransfer)(AddressOf FileExists, _FileNameProperty, 1)
            ValidationRules.AddRule(Of BankTransfer)(AddressOf PathExists, _FileFolderProperty, 1)

            ' Changing FileFolder also rechecks the FileName rules, and changing either date
            ' rechecks the BankId rules, which reruns BankChanged and reloads the lines for the
            ' new range.
            ValidationRules.AddDependentProperty(_FileFolderProperty, _FileNameProperty)
            ValidationRules.AddDependentProperty(_StartDateProperty, _BankIdProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _BankIdProperty)

        End Sub

        ''' <summary>
        ''' Always returns True and works only through side effects: it sets FileExtension and
        ''' FileName from the bank's layout, rechecks the FileName rules and reloads the line list.
        ''' </summary>
        Private Shared Function BankChanged(ByVal target As BankTransfer, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.None Then Return True
            target.LoadProperty(_FileExtensionProperty, target.BankDetail.FileLayoutFileName)

            If target.BankDetail.IsValid AndAlso target.BankDetail.EFTAllowed AndAlso target.BankDetail.FileLayout.IsValid Then
                Dim strFileName As String = target.BankDetail.FileLayoutFileName
                ' Each placeholder token is replaced with the bank's value; a template
                ' "[CompanyBankShortCode]_pay.txt" with short code ABC gives "ABC_pay.txt".
                If strFileName.Contains("[CompanyBankShortCode]") Then strFileName = strFileName.Replace("[CompanyBankShortCode]", target.BankDetail.BankShortCode)
                If strFileName.Contains("[CompanyBankName]") Then strFileName = strFileName.Replace("[CompanyBankName]", target.BankDetail.BankName)
                If strFileName.Contains("[CompanyBankBranchNumber]") Then strFileName = strFileName.Replace("[CompanyBankBranchNumber]", target.BankDetail.BankBranchNumber)
                target.LoadProperty(_FileNameProperty, strFileName)
            Else
                ' When the bank or its layout is unusable the name is cleared; BankLayoutValid
                ' reports the reason.
                target.LoadProperty(_FileNameProperty, String.Empty)
            End If
            ' LoadProperty does not run rules, so the FileName rules are checked explicitly once
            ' the name has changed.
            target.ValidationRules.CheckRules(_FileNameProperty)
            target.SetProperty(_TransactionLinesProperty, BankTransferLineList.GetList(target.BankId, target.StartDate, target.EndDate))

            Return True
        End Function

        ''' <summary>
        ''' Checks stop at the first failure, so only one message is shown, in this order: missing
        ''' bank, missing layout, then EFT not allowed.
        ''' </summary>
        Private Shared Function BankLayoutValid(ByVal target As BankTransfer, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not target.BankDetail.IsValid = True Then
                e.Description = "A valid bank account must be selected"
                Return False
            End If
            If Not target.BankDetail.FileLayout.IsValid Then
                e.Description = "A valid EFT format must be selected"
                Return False
            End If

            e.Description = "This bank cannot be used for bank transfers"
            Return target.BankDetail.EFTAllowed
        End Function

        ''' <summary>
        ''' Warning severity lets the save go ahead, because the write in DataPortal_Insert
        ''' overwrites the existing file.
        ''' </summary>
        Private Shared Function FileExists(ByVal target As BankTransfer, ByVal e As Csla.Validation.RuleArgs) As Boolean
            e.Description = "This file already exists and will be overridden"
            e.Severity = RuleSeverity.Warning
            Return Not File.Exists(target.FullFilePath)
        End Function

        ''' <summary>
        ''' Error severity keeps the object invalid while the folder is missing, so no save is
        ''' attempted into a folder that does not exist.
        ''' </summary>
        Private Shared Function PathExists(ByVal target As BankTransfer, ByVal e As Csla.Validation.RuleArgs) As Boolean
            e.Description = "This path does not exist"
            e.Severity = RuleSeverity.Error
            Return Directory.Exists(target.FileFolder)
        End Function

#End Region

    End Class

End Namespace
