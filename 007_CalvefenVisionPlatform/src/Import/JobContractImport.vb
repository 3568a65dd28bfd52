' Represents one job-to-contract link from an import file and turns valid links into SQL batches.
' JobContractImport loads a stored link by code from the JobContractExport view, or starts a new
' record when nothing matches. Its rules check the row's dates and its contract's state against
' cached contract details and the system date. JobContractImportBase reruns those rules over the
' preview list, then emits one transaction batch per valid row and a final job cache refresh. Job
' and Contract can only be changed while a record is new.
Imports System.ComponentModel
Imports Csla

Namespace Import


    ''' <summary>
    ''' Properties go through the CSLA GetProperty/SetProperty calls, so a change to a registered
    ''' property runs the rules that AddBusinessRules attaches to it.
    ''' </summary>
    <Serializable>
    <TypeDescriptionProvider(GetType(Core.CalvefenTypeDescriptionProvider(Of JobContractImport)))>
    Public Class JobContractImport
        Inherits ImportBusinessBase(Of JobContractImport)

#Region "Events, Properties, Variables, Property Delegates, Enumerations"


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code is read-only and built from Id, e.g. Id 42 gives "42". A record from
        ''' DataPortal_Create has Id 0 and so Code "0", which RecordIsNotFound relies on. A fetched
        ''' code that is not a number is kept as it is.
        ''' </summary>
        <ImportProperty("@Code")>
        <IgnoreForUpdate()>
        <RequiredForNew>
        <RequiredForUpdate()>
        <Validation.StringLength(25)>
        Public Overloads ReadOnly Property Code As String
            Get
                If FetchCode IsNot Nothing Then Return FetchCode
                Return String.Format("{0}", GetProperty(_IdProperty))
            End Get
        End Property


        Private Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Job)
        <ImportProperty("@JobId", "Calvefen.Vision.WinUI.Controls.RepositoryItemJobLookUpEdit")>
        <IgnoreForUpdate()>
        <RequiredForNew()>
        Public Property Job As Integer
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_JobProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Setting Contract reruns ValidContract, and ContractDetails looks up its cached details
        ''' by this value.
        ''' </summary>
        Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Contract)
        <ImportProperty("ContractId", "Calvefen.Vision.WinUI.Controls.RepositoryItemContractLookupEdit")>
        <RequiredForNew()>
        Public Property Contract As Integer
            Get
                Return GetProperty(_ContractProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ContractProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        <ImportProperty("@StartDate")>
        <RequiredForNew()>
        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' New records default EndDate to exactly one year after the system date, so with default
        ''' dates ValidateStartEndDates passes.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        <ImportProperty("@EndDate")>
        <RequiredForNew()>
        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read from the shared detail cache on every access, keyed by Contract, so each rule sees
        ''' the details cached at the moment it runs.
        ''' </summary>
        Public ReadOnly Property ContractDetails As Common.ContractDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Common.ContractDetailInfo)(Me.Contract)
            End Get
        End Property

#End Region

#Region "Common"

        ''' <summary>
        ''' New records may set Job and Contract freely; any other property falls through to the
        ''' base permission check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If Not IsNew Then
                If propertyName.Equals(_JobProperty.Name) OrElse propertyName.Equals(_ContractProperty.Name) Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Lower priorities run first: contract and date-order checks at 0, system-date checks
            ' at 1, and the existence check on Code at 5.
            ValidationRules.AddRule(AddressOf ValidContract, _ContractProperty, 0)
            ValidationRules.AddRule(AddressOf ValidateStartEndDates, _EndDateProperty, 0)
            ValidationRules.AddRule(AddressOf CheckStartEndDates, _StartDateProperty, 1)
            ValidationRules.AddRule(AddressOf CheckStartEndDates, _EndDateProperty, 1)
            ' The True flag links the two dates both ways, so editing either date reruns the rules
            ' of the other, e.g. changing only StartDate still fires ValidateStartEndDates.
            ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty, True)

            ' Code has no registered PropertyInfo, so this rule is attached by property name.
            ValidationRules.AddRule(AddressOf RecordIsNotFound, "Code", 5)

        End Sub

        ''' <summary>
        ''' Validates that a record which does not exist yet has a code of '0'
        ''' </summary>
        Protected Shared Function RecordIsNotFound(ByVal target As JobContractImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Only new records can fail, and only when their Code is not '0', e.g. a new record
            ' reading '57' fails with an Error. Existing records always pass.
            If Not target.Code.Equals("0") AndAlso target.IsNew Then
                e.Description = String.Format("Contract {0} does not exist. New Contracts must have a code of '0'", target.Code)
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Validates that the start date is not greater than the end date
        ''' </summary>
        Private Shared Function ValidateStartEndDates(ByVal target As JobContractImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Equal dates pass; the rule fails only when EndDate is strictly before StartDate.
            If target.EndDate < target.StartDate Then
                e.Description = "End date must be greater than or equal to the start date"
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Validates that the start and end dates are not outside the boundaries of the contract date or current system date
        ''' </summary>
        Private Shared Function CheckStartEndDates(ByVal target As JobContractImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The property under check chooses the test: a StartDate after the system date, or an
            ' EndDate before it, returns an Information result at once. Otherwise the rule itself
            ' always passes.
            If e.PropertyName.Equals(_StartDateProperty.Name) AndAlso target.StartDate > Common.UserDefaultManager.GetManager.CM.SystemDate Then
                e.Description = "Start Date is greater than the current system Date"
                e.Severity = Csla.Validation.RuleSeverity.Information
                Return False
            Else
                If e.PropertyName.Equals(_EndDateProperty.Name) AndAlso target.EndDate < Common.UserDefaultManager.GetManager.CM.SystemDate Then
                    e.Description = "End Date is less than the current system Date"
                    e.Severity = Csla.Validation.RuleSeverity.Information
                    Return False
                End If
            End If

            ' If the row's dates fall outside the contract's own range, the Contract rules are
            ' rerun, so ValidContract refreshes its date messages even though only a date changed.
            If target.ContractDetails.EndDate.HasValue AndAlso target.EndDate > target.ContractDetails.EndDate.Value Then
                target.CheckRules(_ContractProperty)
            ElseIf target.ContractDetails.StartDate.HasValue AndAlso target.StartDate < target.ContractDetails.StartDate.Value Then
                target.CheckRules(_ContractProperty)
            End If
            Return True


        End Function

        Private Shared Function ValidContract(ByVal target As JobContractImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Checks run from most to least serious and stop at the first failure: invalid details
            ' (default severity), inactive (Warning), row dates outside the contract dates
            ' (Information), then contract dates against the system date (Warning).
            If Not (target.ContractDetails.IsValid) Then
                e.Description = "Contract is invalid."
                Return False

            ElseIf Not target.ContractDetails.Active Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Contract is inactive."
                Return False
            Else

                ' Check start and end dates
                If target.ContractDetails.EndDate.HasValue Then
                    ' E.g. a contract ending on day 30 with a row ending on day 31 fails here,
                    ' while a row ending on day 30 passes.
                    If target.EndDate > target.ContractDetails.EndDate.Value Then
                        e.Severity = Csla.Validation.RuleSeverity.Information
                        e.Description = "Contract end date is less than the end date."
                        Return False
                    End If
                End If

                If target.ContractDetails.StartDate.HasValue Then
                    If target.StartDate < target.ContractDetails.StartDate.Value Then
                        e.Severity = Csla.Validation.RuleSeverity.Information
                        e.Description = "Contract start date is greater than the start date."
                        Return False
                    End If
                End If

                ' Check Dates against system date
                If target.ContractDetails.EndDate.HasValue Then
                    ' An expired or not-yet-started contract is only reported once the row's own
                    ' dates sit inside the contract's range.
                    If target.ContractDetails.EndDate.Value < Common.UserDefaultManager.GetManager.CM.SystemDate Then
                        e.Severity = Csla.Validation.RuleSeverity.Warning
                        e.Description = "Contract has passed it's expiry date."
                        Return False
                    End If
                End If

                If target.ContractDetails.StartDate.HasValue Then
                    If target.ContractDetails.StartDate.Value > Common.UserDefaultManager.GetManager.CM.SystemDate Then
                        e.Severity = Csla.Validation.RuleSeverity.Warning
                        e.Description = "Contract has not reached it's commencement date."
                        Return False
                    End If
                End If

            End If

            Return True

        End Function

        Private Shared Function ValidJob(ByVal target As JobContractImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If Not (target.ContractDetails.IsValid) Then
                e.Description = "Contract is invalid."
                Return False

            ElseIf Not target.ContractDetails.Active Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "Contract is inactive."
                Return False

            End If

            Return True

        End Function

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Always returns an object: the stored row if one matches Code, otherwise a new record
        ''' built by DataPortal_Fetch.
        ''' </summary>
        Public Shared Function GetJobContract(Code As String) As JobContractImport

            Return DataPortal.Fetch(Of JobContractImport)(New SingleCriteria(Of JobContractImport, String)(Code))

        End Function

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobContractImport, String))

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' The code is passed as a parameter, and only the first matching row is read.
                    cmd.CommandText = String.Format("SELECT * FROM [jc].[JobContractExport] WHERE Code = @Code")

                    cmd.Parameters.AddWithValue("@Code", criteria.Value)

                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())

                        ' With no match, criteria '0' gives a plain new record. Any other code,
                        ' e.g. '57', is handed to KeepRequestedCode on a new record, which is then
                        ' rule-checked so RecordIsNotFound can report it.
                        If Not dr.Read Then

                            If criteria.Value = "0" Then
                                DataPortal_Create()
                                CheckRules()
                            Else
                                DataPortal_Create()
                                KeepRequestedCode(_IdProperty, criteria.Value)
                                MarkNew()
                                CheckRules()
                            End If

                            ' Returning here skips the column loads, leaving the defaults set by
                            ' DataPortal_Create.
                            Return

                        End If

                        ' Code is not read from the view; the getter derives it from Id unless
                        ' FetchCode is set.
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("JobContractId"))
                            LoadProperty(_JobProperty, .GetInteger("JobId"))
                            LoadProperty(_ContractProperty, .GetInteger("ContractId"))
                            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                            LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
                        End With

                    End Using

                End Using

            End Using

        End Sub

        Private Overloads Sub DataPortal_Create()

            LoadProperty(_IdProperty, 0)
            ' LoadProperty sets values without running rules, so callers in DataPortal_Fetch call
            ' CheckRules afterwards.
            LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(1))

            MyBase.DataPortal_Create()

            MarkNew()

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Runs the import for job contracts: it rechecks rules over the preview list and produces the
    ''' SQL scripts.
    ''' </summary>
    <Serializable>
    Public Class JobContractImportBase
        Inherits CalvefenImportBase(Of JobContractImportList, JobContractImport)


        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(JobImportBase).FullName)
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "JobContract"
            End Get
        End Property

        ''' <summary>
        ''' Job matches the core.updateCache 'Job' command that GetScripts appends last.
        ''' </summary>
        Public Overrides ReadOnly Property RefreshCacheObjectType As String
            Get
                Return "Job"
            End Get
        End Property


        Public Overrides Function GetScripts() As List(Of String)

            Dim cmds As New List(Of String)

            ' Build the commands to execute

            Dim cmdUpdate As String = String.Format("EXEC {0} {1} = @Id, |COLUMNS| ", "[jc].[importJobContract]", "@JobContractId")

            Dim cmdLog As String = String.Format("EXEC {0} 'jc', 'JobContract', @Id, @JobId, 'U'", "[admin].[changeLogMassUpdate]")

            Dim cmdLogJob As String = String.Format("EXEC {0} 'jc', 'Job', @JobId, @JobId, 'U'", "[admin].[changeLogMassUpdate]")

            Dim cmdCache As String = String.Format("EXEC {0} 'Job'", "[core].[updateCache]")

            ' Records which jobs are already logged, so each job gets one 'Job' change-log entry
            ' across the whole script set. E.g. with three rows for job 12, only the first batch
            ' logs job 12.
            Dim Jobs As New System.Collections.Generic.Dictionary(Of Integer, String)


            ' Loop through the records and create the INSERT or UPDATE statement

            For Each contract In DirectCast(Me._previewData, JobContractImportList)

                If contract.IsValid Then
                    Dim sqlCommand As New Text.StringBuilder
                    Dim cmdFinal As String

                    ' Each valid row's statements are wrapped in their own BEGIN TRAN/COMMIT TRAN
                    ' and returned as a separate string.
                    sqlCommand.AppendLine("BEGIN")
                    sqlCommand.AppendLine("BEGIN TRAN")
                    sqlCommand.AppendLine("DECLARE @Id AS INTEGER")
                    sqlCommand.AppendLine("DECLARE @JobId AS INTEGER")

                    ' @JobId is set in every batch because both cmdLog and cmdLogJob read it.
                    sqlCommand.AppendLine(String.Format("SELECT @JobId = {0}", contract.Job))
                    If Not Jobs.ContainsKey(contract.Job) Then
                        Jobs.Add(contract.Job, contract.Job.ToString)
                        sqlCommand.AppendLine(cmdLogJob)
                    End If


                    If contract.IsNew() Then

                        sqlCommand.AppendLine("SET @Id = 0")

                        cmdFinal = cmdUpdate.Replace("|COLUMNS|", BuildInsertString(Me.Mappings, contract, "", ""))

                        sqlCommand.AppendLine(cmdFinal)

                    Else

                        ' Only the selected mappings become update columns, and cmdLog records the
                        ' change under the row's Id and Job.
                        sqlCommand.AppendLine(String.Format("SELECT @Id = {0}", contract.Id))

                        sqlCommand.AppendLine(BuildUpdateString(Me.Mappings.SelectedMappings, contract, "[jc].[JobContract]", "JobContractId", "@Id", "", ""))

                        sqlCommand.AppendLine(cmdLog)

                    End If

                    sqlCommand.AppendLine("COMMIT TRAN")
                    sqlCommand.AppendLine("END")

                    cmds.Add(sqlCommand.ToString)

                End If

                ' Runs for every preview row, valid or not, so progress counts all rows.
                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If

            Next

            ' Refresh the job cache
            cmds.Add(cmdCache)

            ' The cache command is always added, even when no row was valid, so the list is never
            ' empty.
            Return cmds

        End Function

        ''' <summary>
        ''' Calls the UI callback before checking each preview row, then runs the rules in the
        ''' OnUpdate state.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()

            For Each jobContract In Me.GetPreviewData

                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If

                jobContract.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next

        End Sub
    End Class
End Namespace
