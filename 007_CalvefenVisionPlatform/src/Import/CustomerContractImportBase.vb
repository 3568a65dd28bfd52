' Imports customer-contract rows from a tabular file: a list loader turns each row into a
' validated business object, and an import base turns the valid objects into SQL batches.
' CustomerContractImportList.DataPortal_Fetch reads the rows in parallel and looks up each
' existing record by its code through CustomerContractImport.GetCustomerContract. It then writes
' the mapped column values onto that record, translating customer and contract values through
' lookup lists. CustomerContractImport holds one row, its validation rules and its contract
' details from the shared detail cache. CustomerContractImportBase rechecks rules over the preview
' data, and GetScripts emits one transaction per valid item plus a final cache refresh.
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Validation

Namespace Import

  ''' <summary>
  ''' Editable CSLA object for one imported customer-contract row. Customer and Contract become
  ''' read-only once the object is not new. The date rules compare against both the contract's own
  ''' date range and the configured system date.
  ''' </summary>
  <Serializable()> _
  <System.ComponentModel.TypeDescriptionProvider(GetType(Core.CalvefenTypeDescriptionProvider(Of CustomerContractImport)))> _
  Public Class CustomerContractImport
    Inherits ImportBusinessBase(Of CustomerContractImport)


#Region "Properties"
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    <IgnoreForUpdate(), RequiredForNew(), RequiredForUpdate(), StringLength(25)> _
    <ImportProperty("@Code")>
    Public ReadOnly Property Code() As String
      Get
        ' Code is the Id as text, so every row built by DataPortal_Create has a code of "0", which
        ' is the only code RecordIsNotFound accepts for new rows. A fetched code that is not a
        ' number is kept as it is.
        If FetchCode IsNot Nothing Then Return FetchCode
        Return $"{GetProperty(_IdProperty)}"
      End Get
    End Property

    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
    <RequiredForNew(), IgnoreForUpdate(), ImportProperty("@CustomerId", "Calvefen.Vision.WinUI.Controls.RepositoryItemCustomerLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary)> _
    Public Property Customer() As Integer
      Get
        Return GetProperty(_CustomerProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CustomerProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Contract)
    <RequiredForNew(), ImportProperty("ContractId", "Calvefen.Vision.WinUI.Controls.RepositoryItemContractLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary)> _
    Public Property Contract() As Integer
      Get
        Return GetProperty(_ContractProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ContractProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    <RequiredForNew(), ImportProperty("@StartDate")>
    Public Property StartDate() As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    <RequiredForNew(), ImportProperty("@EndDate")>
    Public Property EndDate() As Date
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Read from the shared detail cache by the current Contract id on every access, so it follows
    ''' any change to Contract. The rules below read it several times per check.
    ''' </summary>
    Public ReadOnly Property ContractDetails As Calvefen.Vision.Platform.Common.ContractDetailInfo
      Get
        Return Core.DetailInfoCache.GetCache().GetObject(Of Common.ContractDetailInfo)(Contract)
      End Get
    End Property

    ''' <summary>
    ''' Customer and Contract can only be set while the object is new. For a fetched record they are
    ''' refused here before the base class decides, while the dates stay writable.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If Not IsNew Then
        If (propertyName.Equals(_CustomerProperty.Name) OrElse propertyName.Equals(_ContractProperty.Name)) Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Lower priority numbers run first: the contract and date-order rules at 0, the system-date
    ''' and contract-range checks at 1, and the code check last at 5.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(Of CustomerContractImport)(AddressOf ValidContract, _ContractProperty, 0)
      ValidationRules.AddRule(Of CustomerContractImport)(AddressOf ValidateStartEndDates, _EndDateProperty, 0)
      ValidationRules.AddRule(Of CustomerContractImport)(AddressOf CheckStartEndDates, _StartDateProperty, 1)
      ValidationRules.AddRule(Of CustomerContractImport)(AddressOf CheckStartEndDates, _EndDateProperty, 1)
      ' With the last argument True the dependency runs both ways, so changing either date
      ' rechecks the rules of the other.
      ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty, True)
      ' Registered by the name "Code" because Code has no PropertyInfo of its own.
      ValidationRules.AddRule(Of CustomerContractImport)(AddressOf RecordIsNotFound, "Code", 5)
    End Sub

#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Fails only for a new object whose code is not "0". A fetch of code "123" that found no row
    ''' is marked new with that code kept, so it lands here as an error. A fetched existing record
    ''' passes whatever its code.
    ''' </summary>
    Protected Shared Function RecordIsNotFound(target As CustomerContractImport, e As RuleArgs) As Boolean
      If (Not target.Code.Equals("0") AndAlso target.IsNew) Then
        e.Description = $"Contract {target.Code} does not exist. New Contracts must have a code of '0'"
        e.Severity = RuleSeverity.Error
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Equal dates pass, and an end date one day before the start fails. No severity is set, so the
    ''' RuleArgs default applies.
    ''' </summary>
    Private Shared Function ValidateStartEndDates(target As CustomerContractImport, e As RuleArgs) As Boolean

      If (target.EndDate < target.StartDate) Then
        e.Description = "End date must be greater than or equal to the start date"
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Shared by both dates and split on e.PropertyName: a start date after the system date, or an
    ''' end date before it, gives an informational failure. Otherwise, when a date falls outside the
    ''' contract's own range, it rechecks the Contract rules so that ValidContract's range messages
    ''' follow date edits. The method itself still returns True in that case.
    ''' </summary>
    Private Shared Function CheckStartEndDates(target As CustomerContractImport, e As RuleArgs) As Boolean

      If (e.PropertyName.Equals(_StartDateProperty.Name) AndAlso target.StartDate > UserDefaultManager.GetManager().CM.SystemDate) Then
        e.Description = "Start Date is greater than the current system Date"
        e.Severity = RuleSeverity.Information
        Return False
      ElseIf (e.PropertyName.Equals(_EndDateProperty.Name) AndAlso target.EndDate < UserDefaultManager.GetManager().CM.SystemDate) Then
        e.Description = "End Date is less than the current system Date"
        e.Severity = RuleSeverity.Information
        Return False
      End If

      ' Returning early after the end-date recheck skips the start-date comparison below. One
      ' recheck of Contract covers both, since ValidContract tests both ranges.
      If target.ContractDetails.EndDate.HasValue Then
        If target.EndDate > target.ContractDetails.EndDate.Value Then
          target.CheckRules(_ContractProperty)
          Return True
        End If
      End If

      If target.ContractDetails.StartDate.HasValue Then
        If target.StartDate < target.ContractDetails.StartDate.Value Then
          target.CheckRules(_ContractProperty)
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Checks run in order and stop at the first failure: invalid contract (error), inactive
    ''' (warning), item dates outside the contract's dates (information), then the contract expired
    ''' or not yet started against the system date (warning). An item ending one day after the
    ''' contract's end date gets the information message, and the expiry warning is then not
    ''' reported even if it also applies.
    ''' </summary>
    Private Shared Function ValidContract(target As CustomerContractImport, e As RuleArgs) As Boolean

      If Not target.ContractDetails.IsValid Then
        e.Severity = RuleSeverity.Error
        e.Description = "Contract is invalid."
        Return False
      End If

      If Not target.ContractDetails.Active Then
        e.Severity = RuleSeverity.Warning
        e.Description = "Contract is inactive."
        Return False
      End If

      If (target.ContractDetails.EndDate.HasValue) Then
        If (target.EndDate > target.ContractDetails.EndDate.Value) Then
          e.Severity = RuleSeverity.Information
          e.Description = "Contract end date is less than the end date."
          Return False
        End If
      End If

      If target.ContractDetails.StartDate.HasValue Then
        If target.StartDate < target.ContractDetails.StartDate.Value Then
          e.Severity = RuleSeverity.Information
          e.Description = "Contract start date is greater than the start date."
          Return False
        End If
      End If

      If target.ContractDetails.EndDate.HasValue Then
        If (target.ContractDetails.EndDate.Value < UserDefaultManager.GetManager().CM.SystemDate) Then
          e.Severity = RuleSeverity.Warning
          e.Description = "Contract has passed it's expiry date."
          Return False
        End If
      End If

      If target.ContractDetails.StartDate.HasValue Then
        If (target.ContractDetails.StartDate.Value > UserDefaultManager.GetManager().CM.SystemDate) Then
          e.Severity = RuleSeverity.Warning
          e.Description = "Contract has not reached it's commencement date."
          Return False
        End If
      End If

      Return True

    End Function

    ''' <summary>
    ''' Runs the same validity and activity checks that open ValidContract, but the invalid case
    ''' leaves the severity at its default.
    ''' </summary>
    Private Shared Function ValidCustomer(target As CustomerContractImport, e As RuleArgs) As Boolean

      If Not target.ContractDetails.IsValid Then
        e.Description = "Contract is invalid."
        Return False
      End If

      If Not target.ContractDetails.Active Then
        e.Severity = RuleSeverity.Warning
        e.Description = "Contract is inactive."
        Return False
      End If

      Return True

    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Fetches by code through the data portal. A code with no matching row still returns an
    ''' object, a new item built in DataPortal_Fetch.
    ''' </summary>
    Public Shared Function GetCustomerContract(Code As String) As CustomerContractImport
      Return DataPortal.Fetch(Of CustomerContractImport)(New SingleCriteria(Of CustomerContractImport, String)(Code))
    End Function

    ''' <summary>
    ''' Three outcomes: a row found loads its values; code "0" with no row becomes a fresh default
    ''' item; any other code with no row becomes a new item that keeps the requested code so
    ''' RecordIsNotFound can flag it. Only the two new paths run CheckRules here.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomerContractImport, String))
      Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          ' The table and column names are fixed text, and only the code goes in as a parameter.
          cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", "[dr].[CustomerContractExport]", "Code")
          cmd.Parameters.AddWithValue("@Code", criteria.Value)
          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            Dim result As Boolean = dr.Read()
            If Not result AndAlso criteria.Value = "0" Then

              DataPortal_Create()
              CheckRules()
              Return

            Else
              ' A non-zero code with no matching row is kept (as the Id if it is a number) and
              ' marked new, so RecordIsNotFound reports that the code does not exist.
              If Not result Then
                DataPortal_Create()
                KeepRequestedCode(_IdProperty, criteria.Value)
                MarkNew()
                CheckRules()
                Return
              End If
            End If

            With dr
              ' Column names come from the export view, where the key column is
              ' CustomerContractId.
              LoadProperty(_IdProperty, .GetInteger("CustomerContractId"))
              LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
              LoadProperty(_ContractProperty, .GetInteger("ContractId"))
              LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
              LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
            End With

          End Using
        End Using
      End Using
    End Sub


    ''' <summary>
    ''' Sets Id to 0, so Code reads "0" unless a requested code is kept. The start date is the
    ''' system date and the end date is one year later; AddYears on a leap day gives the 28th of
    ''' February. The base create runs after these loads, then MarkNew.
    ''' </summary>
    Private Sub DataPortal_Create()

      LoadProperty(_IdProperty, 0)
      LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
      LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(1))

      MyBase.DataPortal_Create()
      MarkNew()

    End Sub

#End Region


  End Class

  ''' <summary>
  ''' Drives the import for this type: which permission grants the view, which object type names the
  ''' updates, and how preview items become SQL scripts.
  ''' </summary>
  <Serializable()>
  Public Class CustomerContractImportBase
    Inherits CalvefenImportBase(Of CustomerContractImportList, CustomerContractImport)

    Public Overrides ReadOnly Property CanAccessView As Boolean
      Get
        ' Access is checked against the customer import type's full name, not against this class.
        Return Principal.CurrentPrincipal.CanAccessObject(GetType(CustomerImportBase).FullName)
      End Get
    End Property

    Public Overrides ReadOnly Property UpdateObjectType As String
      Get
        Return "CustomerContract"
      End Get
    End Property

    ''' <summary>
    ''' Refreshes the customer cache, matching the 'Customer' update script added at the end of
    ''' GetScripts.
    ''' </summary>
    Public Overrides ReadOnly Property RefreshCacheObjectType As String
      Get
        Return "Customer"
      End Get
    End Property

    ''' <summary>
    ''' Builds one self-contained batch per valid preview item and one closing cache update. Three
    ''' valid items for customer 5 plus one invalid item give four scripts. Only the first batch
    ''' logs the customer change, and the invalid item adds no script.
    ''' </summary>
    Public Overrides Function GetScripts() As List(Of String)
      Dim _scripts As New List(Of String)

      ' |COLUMNS| is a placeholder that the insert branch replaces with the mapped column
      ' assignments for each item.
      Dim InsertString As String = String.Format("EXEC {0} {1} = @Id, |COLUMNS| ", "[dr].[importCustomerContract]", "@CustomerContractId")
      Dim ChangeLogString As String = String.Format("EXEC {0} 'dr', 'CustomerContract', @Id, @CustomerId, 'U'", "[admin].[changeLogMassUpdate]")
      Dim ChangeLogCustomerString As String = String.Format("EXEC {0} 'dr', 'Customer', @CustomerId, @CustomerId, 'U'", "[admin].[changeLogMassUpdate]")
      Dim CacheUpdateString As String = String.Format("EXEC {0} 'Customer'", "[core].[updateCache]")

      ' Tracks customers already logged across the whole run, so each customer gets one change-log
      ' call however many contracts it has.
      Dim CustomerList As New Dictionary(Of Integer, String)
      For Each Item In _previewData
        If Item.IsValid Then
          Dim SqlString As String
          Dim sb As New Text.StringBuilder()
          sb.AppendLine("BEGIN")
          sb.AppendLine("BEGIN TRAN")
          sb.AppendLine("DECLARE @Id AS INTEGER")
          sb.AppendLine("DECLARE @CustomerId AS INTEGER")
          ' Customer is an Integer, so it is written into the SQL as a number.
          sb.AppendLine($"SELECT @CustomerId = {Item.Customer}")

          If Not CustomerList.ContainsKey(Item.Customer) Then
            CustomerList.Add(Item.Customer, Item.Customer.ToString)
            sb.AppendLine(ChangeLogCustomerString)
          End If

          ' New items go through the import procedure with @Id set to 0. Existing ones get a
          ' direct update of [dr].[CustomerContract] keyed on CustomerContractId, followed by a
          ' contract change-log entry. Only the update path uses SelectedMappings.
          If Item.IsNew Then
            sb.AppendLine("SET @Id = 0")
            SqlString = InsertString.Replace("|COLUMNS|", BuildInsertString(Mappings, Item, "", ""))
            sb.AppendLine(SqlString)
          Else
            sb.AppendLine($"SELECT @Id = {Item.Id}")
            sb.AppendLine(BuildUpdateString(Mappings.SelectedMappings, Item, "[dr].[CustomerContract]", "CustomerContractId", "@Id", "", ""))
            sb.AppendLine(ChangeLogString)
          End If

          sb.AppendLine("COMMIT TRAN")
          sb.AppendLine("END")
          _scripts.Add(sb.ToString)

        End If

        ' Called for every item, valid or not, so a progress display advances once per preview
        ' row.
        UIUpdateMethod?.Invoke()
      Next

      ' Added once after all item batches, so the cache refresh runs after every change.
      _scripts.Add(CacheUpdateString)


      Return _scripts
    End Function


    ''' <summary>
    ''' Reruns each preview item's rules in the update state, signalling the UI before each item.
    ''' </summary>
    Public Overrides Sub DoCheckRulesWithLocking()
      For Each item In GetPreviewData()
        UIUpdateMethod?.Invoke()
        item.CheckRules(ValidationRuleState.OnUpdate)
      Next
    End Sub


  End Class

  <Serializable()>
  Public Class CustomerContractImportList
    Inherits CalvefenBusinessListBase(Of CustomerContractImportList, CustomerContractImport)

    ''' <summary>
    ''' Private, so instances come from the data portal or from inside this class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the list from the import file's rows. Change events are off during the load and
    ''' restored to their previous setting afterwards, so bound views are not updated per row.
    ''' </summary>
    Private Shadows Sub DataPortal_Fetch(criteria As ImportBase.Criteria)
      Const IdOrCodeProperty As String = "Code"

      Dim RaiseEvents As Boolean = Me.RaiseListChangedEvents
      Me.RaiseListChangedEvents = False

      ' The file column mapped to the Code property is the row key. First throws if no mapping
      ' targets Code.
      Dim key As String = (From o In criteria.Mappings Where o.ImportClassProperty.Equals(IdOrCodeProperty)).First.FileColumn
      ' Both lookup lists are loaded once here and shared by all the parallel workers below.
      Dim CustomerInfoList As Calvefen.Vision.Platform.Debtors.CustomerLookupInfoList = Core.CalvefenReadOnlyListBase(Of Debtors.CustomerLookupInfoList, Debtors.CustomerLookupInfo).GetList
      Dim ContractInfoList As Calvefen.Vision.Platform.Common.ContractLookupInfoList = Core.CalvefenReadOnlyListBase(Of Common.ContractLookupInfoList, Common.ContractLookupInfo).GetList

      ' Rows are processed concurrently up to the configured parallelism, so the order of items in
      ' the list need not follow the file. Each worker fetches its own record from the database.
      Parallel.ForEach(criteria.Data.AsEnumerable,
                       New ParallelOptions With {.MaxDegreeOfParallelism = Common.DefaultManager.GetManager().CM.MaxParallelDup},
                       Sub(item As DataRow)
                         Dim importItem As CustomerContractImport

                         Dim id = Convert.ToString(item(key))
                         ' Rows with a blank key are skipped entirely.
                         If Not String.IsNullOrWhiteSpace(id) Then
                           importItem = CustomerContractImport.GetCustomerContract(id)

                           ' In update-only mode, rows whose code matched no record (Id below 1)
                           ' are dropped before being added.
                           If criteria.UpdateOnly AndAlso importItem.Id < 1 Then
                             Return
                           End If

                           Dim invalidAction As Action(Of String, String) = AddressOf importItem.InvalidValues.Add
                           ' The item is added before its values are mapped, so it is in the list
                           ' even if every mapping fails.
                           AddAsync(importItem)
                           Dim strNewValue As String
                           Dim strOldValue As String
                           For Each Mapping In criteria.Mappings.SelectedMappings
                             strNewValue = Convert.ToString(item(Mapping.FileColumn))
                             strOldValue = strNewValue
                             Try
                               ' Customer and Contract file values are first translated through
                               ' the lookup lists. An empty translation skips this mapping and
                               ' leaves the property at its fetched or default value.
                               Select Case Mapping.ImportClassProperty.ToFieldName()
                                 Case "Customer"
                                   strNewValue = ImportBase.MapValue(CustomerInfoList, strNewValue, invalidAction, Mapping.ImportClassProperty)
                                   If String.IsNullOrWhiteSpace(strNewValue) Then
                                     Continue For
                                   End If
                                 Case "Contract"
                                   strNewValue = ImportBase.MapValue(ContractInfoList, strNewValue, invalidAction, Mapping.ImportClassProperty)
                                   If String.IsNullOrWhiteSpace(strNewValue) Then
                                     Continue For
                                   End If
                               End Select
                               Mapping.SetValue(importItem, strNewValue, strOldValue, invalidAction, Mapping.ImportClassProperty)
                             Catch ex As Exception
                               ' A failing mapping is recorded against its property, and the loop
                               ' goes on with the next mapping.
                               importItem.InvalidValues.Add(Mapping.ImportClassProperty, ex.Message)
                             End Try

                           Next
                         End If
                       End Sub)

      Me.RaiseListChangedEvents = RaiseEvents

    End Sub

  End Class

End Namespace
