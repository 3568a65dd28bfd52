' Represents a service quote as a CSLA business object. It holds header fields as managed
' properties, a list of quote lines and a list of extended properties, and reads and writes them
' through stored procedures in the sv schema. A fetch loads the header, then the lines from the
' reader's next result set, and then runs the OnFetch rule set. The rules in that set fill in
' customer, service item, project, notes and template lines from the linked service request.
' Saving and processing both go through DoInsertUpdate, which calls a merge procedure, reads back
' the id and modification time, and then updates the children. CanWriteProperty and AllowWrite
' control edits based on the lines, the linked request, the processed state and the status as
' loaded from the database.
Imports Csla
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Admin

Namespace Service.Transaction

  <Serializable()>
  Partial Public NotInheritable Class ServiceQuote
    Inherits CalvefenTransactionBase(Of ServiceQuote, ServiceQuoteLineList, ServiceQuoteLine)
    Implements ITransactionDocument
    Implements ICloneAsNew, IExtendedProperty

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Fixed type of this transaction. Its enum name is also the key for the header's extended
    ''' properties and, with "Line" appended, for the lines' extended-property templates.
    ''' </summary>
    Public Overrides ReadOnly Property TransactionType As TransactionType
      Get
        Return TransactionType.ServiceQuote
      End Get
    End Property
    Protected Overrides ReadOnly Property TransactionDatesToCheck As System.Collections.Generic.IEnumerable(Of Date)
      Get
        ' Only the header date goes to the base class date checks; the lines add no dates of their
        ' own.
        Return New List(Of Date) From {TransactionDate}
      End Get
    End Property

#Region " Properties "

    ''' <summary>
    ''' Gets the service quote id
    ''' </summary>
    #Region " Fields "
    ''' <summary>
    ''' Managed-property registrations. Every getter and setter below goes through these, so CSLA
    ''' can track each property's value, dirty state and rules.
    ''' </summary>
    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
    Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItem)
    Private Shared ReadOnly _ServiceItemHasCustomerProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceItemHasCustomer)
    Private Shared ReadOnly _ServiceQuoteStatusProperty As PropertyInfo(Of ServiceQuoteStatus) = RegisterProperty(Of ServiceQuoteStatus)(Function(c) c.ServiceQuoteStatus)
    ''' <summary>
    ''' Holds the status as read from the database or set on create and clone. No public setter
    ''' exists, so rules and write checks can compare the edited status with the stored one.
    ''' </summary>
    Private Shared ReadOnly _ServiceQuoteStatusOriginalProperty As PropertyInfo(Of ServiceQuoteStatus) = RegisterProperty(Of ServiceQuoteStatus)(Function(c) c.ServiceQuoteStatusOriginal)
    Private Shared ReadOnly _ServiceRequestProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceRequest)
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    #End Region

    ''' <summary>
    ''' Also serves as the parent id for extended properties. It comes from GetNextId on create and
    ''' clone, and is replaced by the id the merge procedure returns after a save.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property


    ''' <summary>
    ''' Gets or Sets Request Id
    ''' </summary>
    Public Property ServiceRequest As Integer
      Get
        Return GetProperty(_ServiceRequestProperty)
      End Get
      Set(ByVal value As Integer)
        ' SetProperty is skipped when the value is unchanged, so reassigning the same request
        ' raises no change and does not rerun the request-driven rules.
        If ReadProperty(_ServiceRequestProperty) <> value Then
          SetProperty(_ServiceRequestProperty, value)
        End If
      End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Item id
    ''' </summary>
    Public Property ServiceItem As Integer
      Get
        Return GetProperty(_ServiceItemProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ServiceItemProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Customer id
    ''' </summary>
    <Required()>
    Public Property Customer As Integer
      Get
        Return GetProperty(_CustomerProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CustomerProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Reference
    ''' </summary>
    <StringLength(25)>
    Public Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ReferenceProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Transaction date
    ''' </summary>
    <Required()>
    Public Property TransactionDate As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_TransactionDateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or Sets Service quote status
    ''' </summary>
    <Required()>
    Public Property ServiceQuoteStatus As ServiceQuoteStatus
      Get
        Return GetProperty(_ServiceQuoteStatusProperty)
      End Get
      Set(ByVal value As ServiceQuoteStatus)
        SetProperty(_ServiceQuoteStatusProperty, value)
      End Set
    End Property

    Public ReadOnly Property ServiceQuoteStatusOriginal As ServiceQuoteStatus
      Get
        Return GetProperty(_ServiceQuoteStatusOriginalProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets or Sets project reference
    ''' </summary>
    Public Property Project As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or Sets notes for the transactions header
    ''' </summary>
    Public Property Notes As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_NotesProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the transactions extendable associated data.
    ''' </summary>
    Public Overloads ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
      Get
        Return GetProperty(_ExtendedPropertiesProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the template items for extended properties that can be associated with the lines on this transaction
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LinesExtendedProperties As ExtendedPropertyTemplateItemInfoList
      Get
        ' Loaded lazily on first access and then kept in the field manager. The key is the type
        ' name plus "Line" with parent id 0; for this type that is "ServiceQuoteLine".
        If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
          LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(TransactionType), TransactionType)), 0))
        End If
        Return GetProperty(_LinesExtendedPropertiesProperty)
      End Get
    End Property

    ''' <summary>
    ''' Set only by ServiceItemValueUpdated. It records that the current customer was copied from
    ''' the service item, so clearing the item also clears that customer.
    ''' </summary>
    Public ReadOnly Property ServiceItemHasCustomer As Boolean
      Get
        Return GetProperty(_ServiceItemHasCustomerProperty)
      End Get
    End Property


#End Region ' Properties

    Friend ReadOnly Property AllowWrite As Boolean
      Get
        ' An unprocessed quote is always writable. A processed one is writable only when no line
        ' is used and the stored status is Pending. Example: a processed quote stored as Accepted
        ' with unused lines gives False, because the original status is not Pending.
        Return (Not Me.IsProcessed) OrElse (Me.AllowWriteAfterProcess AndAlso Me.ReadProperty(_ServiceQuoteStatusOriginalProperty) = ServiceQuoteStatus.Pending)
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowWriteAfterProcess As Boolean
      Get
        ' Any used line blocks edits after processing. With no lines, Any is False, so this
        ' returns True.
        Return Not Lines.Any(Function(ln) ln.LineUsed)
      End Get
    End Property

#Region " Common Service Quote Items "

    ''' <summary>
    ''' Gets the service request for this service quote.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo
      Get
        ' Resolved through the shared detail cache by the current request id, so the result
        ' follows the id at the moment of the call.
        Return DetailInfoCache.GetCache().GetObject(Of ServiceRequestDetailInfo)(Me.ServiceRequest)
      End Get
    End Property

    ''' <summary>
    ''' Gets the service item for this service quote.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ServiceItemDetails As ServiceItemDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of ServiceItemDetailInfo)(Me.ServiceItem)
      End Get
    End Property

    Public ReadOnly Property CustomerDetails As CustomerDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(Me.Customer)
      End Get
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' An error-severity broken rule on the service request or the transaction number makes the
        ' quote invalid before the base check is even consulted.
        If Me.BrokenRulesCollection.Any(Function(obj) obj.Severity = RuleSeverity.Error AndAlso obj.Property.Equals(False, _ServiceRequestProperty.Name, CalvefenTransactionBase(Of ServiceQuote, ServiceQuoteLineList, ServiceQuoteLine)._TransactionNumberProperty.Name)) Then
          Return False
        End If
        Return MyBase.IsValid
      End Get
    End Property


#End Region 'Common Service Quote Items

#End Region ' Business Properties and Methods

#Region " Business Rules "

    ''' <summary>
    ''' The base rules are added first. Several rules added below are not checks but value-cascading
    ''' steps that always return True; they act only when RuleState is OnFetch.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Rejects an automatic transaction number already used by another row. The args name the
      ' quote table, its number column and its id column, and pass this object's id and automatic
      ' flag property names.
      ValidationRules.AddRule(Of ServiceQuote, Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed, _
      New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs _
                                 (_TransactionNumberProperty, _
                                  _IdProperty.Name, _
                                  _IsAutomaticProperty.Name, _
                                  "[sv].[ServiceQuote]",
                                  "ServiceQuoteNumber",
                                  "ServiceQuoteId"), 0)

      ' The date must pass both the general transaction-date check and the turnover-year check.
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf Validation.CommonRules.ValidServiceRequest, _ServiceRequestProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf Validation.CommonRules.ValidServiceItem, _ServiceItemProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf Validation.CommonRules.ValidCustomer, _CustomerProperty)

      ' These cascades run from CheckRules(ValidationRuleState.OnFetch, ...) calls made after a
      ' fetch, a clone, a template addition and from inside other rules. Under any other rule
      ' state they return without changing anything.
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf ServiceRequestValueUpdated, _ServiceRequestProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf ServiceItemValueUpdated, _ServiceItemProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf AtLeastOneLineRequired, _LinesProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf ProjectValueUpdated, _ProjectProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf CheckCustomer, _CustomerProperty)
      ' Registered so that a change of status reruns the customer rules, letting CheckCustomer
      ' react when the status moves to Accepted.
      ValidationRules.AddDependentProperty(_ServiceQuoteStatusProperty, _CustomerProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf SetServiceQuoteProperties, _ServiceRequestProperty)
      ValidationRules.AddRule(Of ServiceQuote)(AddressOf ServiceQuoteStatusValueUpdated, _ServiceQuoteStatusProperty)

    End Sub

    Private Shared Function ServiceQuoteStatusValueUpdated(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      ' Enforced only during OnFetch checks on a processed quote; new and unprocessed quotes may
      ' switch freely.
      If target.RuleState <> ValidationRuleState.OnFetch OrElse Not target.IsProcessed Then Return True

      ' Ensure correct transition when an accepted quote was rejected/rejected quote was accepted
      If target.ServiceQuoteStatusOriginal = ServiceQuoteStatus.Accepted AndAlso target.ServiceQuoteStatus = ServiceQuoteStatus.Rejected Then
        e.Description = "To set an 'accepted' quote to 'rejected', you must set it to status 'pending' and process it to allow it to be set to 'rejected'."
        Return False
      End If

      If target.ServiceQuoteStatusOriginal = ServiceQuoteStatus.Rejected AndAlso target.ServiceQuoteStatus = ServiceQuoteStatus.Accepted Then
        e.Description = "To set a 'rejected' quote to 'accepted', you must set it to status 'pending' and process it to allow it to be set to 'accepted'."
        Return False
      End If

      Return True

    End Function

    Private Shared Function SetServiceQuoteProperties(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      'Is this first check after loading the data.
      If target.RuleState <> ValidationRuleState.OnFetch Then Return True

      ' Existing lines mean the quote is already filled in, so its notes and lines are left alone.
      ' Only an empty quote takes data from the request.
      If target.Lines.Count > 0 Then Return True

      Using (target.BypassPropertyChecks)
        ' The rule state is OnFetch and the quote has no lines, so the notes are overwritten with
        ' the request's issue text.
        target.Notes = target.ServiceRequestDetails.Issue

        ' Template lines are added only when the request is valid, its template is valid and
        ' active, and that template names a positive service action template id.
        If target.ServiceRequestDetails.IsValid AndAlso
            target.ServiceRequestDetails.RequestTemplate.IsValid AndAlso
            target.ServiceRequestDetails.RequestTemplate.Active AndAlso
            target.ServiceRequestDetails.RequestTemplate.ServiceActionTemplate > 0 Then

          target.Lines.Clear()
          target.AddTemplateDocument(target.ServiceRequestDetails.RequestTemplate.ServiceActionTemplate)
        End If

        ' Reruns the service item rules by property name after notes and lines may have changed.
        target.ValidationRules.CheckRules("ServiceItem")
      End Using

      Return True

    End Function

    Private Shared Function CheckCustomer(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnFetch Then Return True

      ' Without a request, an accepted quote needs a non-prospective customer. With a request this
      ' rule passes, and DoProcess separately refuses an accepted quote that has no request.
      If target.ServiceRequest <= 0 AndAlso target.CustomerDetails.IsProspective AndAlso target.ServiceQuoteStatus = ServiceQuoteStatus.Accepted Then
        e.Description = "A non-prospective customer is required for an accepted service quote."
        Return False
      End If

      Return True

    End Function

    Private Shared Function ServiceRequestValueUpdated(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnFetch Then Return True

      ' Inside BypassPropertyChecks, so the copy is not blocked by CanWriteProperty, which locks
      ' customer and item once a request is set. A request id of 0 or less leaves customer and
      ' item as they are.
      Using (target.BypassPropertyChecks)
        If target.ServiceRequest > 0 Then
          target.Customer = target.ServiceRequestDetails.Customer.Id
          target.ServiceItem = target.ServiceRequestDetails.ServiceItem.Id
        End If
      End Using

      ' Reruns the OnFetch rules for both properties explicitly so that ServiceItemValueUpdated
      ' and CheckCustomer see the values just copied.
      target.CheckRules(ValidationRuleState.OnFetch, _CustomerProperty)
      target.CheckRules(ValidationRuleState.OnFetch, _ServiceItemProperty)

      Return True

    End Function

    Private Shared Function ServiceItemValueUpdated(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnFetch Then Return True

      ' A customer that came from a service item is cleared when the item is cleared. These
      ' setters run outside BypassPropertyChecks.
      If target.ServiceItemHasCustomer AndAlso target.ServiceItem = 0 Then
        target.Customer = 0
        target.SetProperty(_ServiceItemHasCustomerProperty, False)
      End If

      ' Fills the customer only when the item has a customer, an item is selected and no customer
      ' is set yet. Example: item 12 owned by customer 40, with Customer 0, gives Customer 40 and
      ' sets the flag. If Customer is already 7, it stays 7.
      If target.ServiceItemDetails.Customer.Id > 0 AndAlso target.ServiceItem > 0 AndAlso target.Customer = 0 Then
        Using (target.BypassPropertyChecks)
          target.Customer = target.ServiceItemDetails.Customer.Id

          target.SetProperty(_ServiceItemHasCustomerProperty, True)
        End Using
      End If

      ' Rechecks the customer in OnFetch state so that CheckCustomer sees any customer just filled
      ' in.
      target.CheckRules(ValidationRuleState.OnFetch, _CustomerProperty)

      Return True

    End Function

    Private Shared Function AtLeastOneLineRequired(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      ' The description is set first and used only when the count check below fails.
      e.Description = "At least one line is required."
      Return target.Lines.Count > 0

    End Function


    Private Shared Function ProjectRequired(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      ' Processed quotes skip both the required-project check and the project validity check.
      If target.IsProcessed Then Return True

      ' Fails only when the defaults force a project, the project is kept on the header, at least
      ' one line exists and no project is chosen. Otherwise the general ValidProject rule decides.
      If target.Defaults.SV.ForceProject AndAlso target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso
         target.Lines.Any AndAlso target.Project = 0 Then

        e.Description = "A project is required"
        Return False

      End If

      Return Validation.CommonRules.ValidProject(target, e)

    End Function

    Private Shared Function ProjectValueUpdated(ByVal target As ServiceQuote, ByVal e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnFetch Then Return True

      ' Line change events are turned off while each line's project is set, so OnChildChanged does
      ' not rerun the line rules per assignment. The Finally block restores the previous setting
      ' even on error.
      Dim restoreAllowEvents As Boolean = target.Lines.RaiseListChangedEvents
      Try
        target.Lines.RaiseListChangedEvents = False
        ' At line level, any header project is cleared. At header level, the header project,
        ' including 0, is pushed down to every line.
        If target.Defaults.SV.ProjectLevel <> TransactionLevelMethod.ByHeader AndAlso target.Project <> 0 Then
          target.Project = 0
        ElseIf target.Defaults.SV.ProjectLevel = TransactionLevelMethod.ByHeader Then
          For Each qLine As ServiceQuoteLine In target.Lines
            qLine.Project = target.Project
          Next
        End If
      Finally
        target.Lines.RaiseListChangedEvents = restoreAllowEvents
      End Try

      Return True

    End Function

#End Region ' Business Rules

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only from the data portal and the shared factory methods.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region ' Constructors

#Region " Factory Methods "

    Public Overloads Shared Function GetObject(sourceObject As ITransaction, number As String) As ServiceQuote

      ' The table and column names are constants and the number travels as the @Number parameter.
      ' A missing row yields no id and leads to DoesNotExistException.
      Dim id As Integer? = ScalarCommand.Execute(Of Integer?) _
                           (String.Format("SELECT {0} FROM {1} WHERE {2} = @Number", _
                                          "ServiceQuoteId", _
                                          "[sv].[ServiceQuote]", _
                                          "ServiceQuoteNumber"), "@Number", number)
      If id IsNot Nothing Then Return GetObject(sourceObject, id.Value)
      Throw New DoesNotExistException(GetType(ServiceQuote))

    End Function

    ''' <summary>
    ''' Fetches an existing quote as a template and overwrites its request, customer, item,
    ''' reference, date and both status values. It then returns a copy made by
    ''' ObjectCloner.CloneAsNew.
    ''' </summary>
    Public Shared Function FetchAndClone(ByVal sourceObject As ITransaction, ByVal transactionId As Integer, ByVal serviceRequestId As Integer, ByVal customerId As Integer, serviceItemId As Integer) As ServiceQuote

      Dim result As ServiceQuote = GetObject(sourceObject, transactionId)

      ' LoadProperty bypasses setters and rules, so none of the cascades run on these values here;
      ' the OnFetch check in ICloneAsNew_CloneAsNew runs them.
      result.LoadProperty(_ServiceRequestProperty, serviceRequestId)
      result.LoadProperty(_CustomerProperty, customerId)
      result.LoadProperty(_ServiceItemProperty, serviceItemId)
      result.LoadProperty(_ReferenceProperty, String.Empty)
      result.LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
      result.LoadProperty(_ServiceQuoteStatusProperty, ServiceQuoteStatus.Pending)
      result.LoadProperty(_ServiceQuoteStatusOriginalProperty, ServiceQuoteStatus.Pending)

      Return ObjectCloner.CloneAsNew(result)

    End Function


#End Region ' Factory Methods

#Region " Data Access "

    ''' <summary>
    ''' Creates a new object, used by factory methods.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub DataPortal_Create()

      ' A new quote starts Pending in both status fields, so CanWriteProperty lets the service
      ' request be set and AllowWrite compares against Pending.
      LoadProperty(_IdProperty, GetNextId())
      LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
      LoadProperty(_ServiceQuoteStatusProperty, ServiceQuoteStatus.Pending)
      LoadProperty(_ServiceQuoteStatusOriginalProperty, ServiceQuoteStatus.Pending)
      LoadProperty(_LinesProperty, ServiceQuoteLineList.NewList)
      LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(TransactionType), TransactionType), 0))
      MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Loads a service quote object from the source object values or the database, as appropriate.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceQuote, Integer))

      ' Wraps the id so that both fetch paths share one loader.
      DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)


      Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getServiceQuote]"

          cmd.Parameters.AddWithValue("@ServiceQuoteId", criteria.Value)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read Then

              LoadProperty(_IdProperty, dr.GetInteger("ServiceQuoteId"))
              LoadProperty(_TransactionNumberProperty, dr.GetString("ServiceQuoteNumber"))
              ' When automatic numbering is on, the fetched number is flagged automatic; otherwise
              ' the flag is left as loaded.
              If UseAutomaticNumbering() Then LoadProperty(_IsAutomaticProperty, True)
              LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
              LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
              LoadProperty(_NotesProperty, dr.GetString("Notes"))
              LoadProperty(_ServiceRequestProperty, dr.GetInteger("ServiceRequestId"))
              LoadProperty(_ServiceItemProperty, dr.GetInteger("ServiceItemId"))
              LoadProperty(_CustomerProperty, dr.GetInteger("CustomerId"))
              LoadProperty(_ServiceQuoteStatusProperty, dr.GetEnum(Of ServiceQuoteStatus)("ServiceQuoteStatusId"))
              ' The same column fills the stored-status baseline that later status changes are
              ' compared against.
              LoadProperty(_ServiceQuoteStatusOriginalProperty, dr.GetEnum(Of ServiceQuoteStatus)("ServiceQuoteStatusId"))
              ' MarkProcessed runs before the project and lines are loaded, because both steps use
              ' IsProcessed.
              If dr.GetBoolean("IsPosted") Then
                MarkProcessed()
              End If
              ' The header project is loaded only for processed quotes or header-level projects.
              ' An unprocessed quote with line-level projects starts with project 0.
              If IsProcessed OrElse Defaults.SV.ProjectLevel = TransactionLevelMethod.ByHeader Then
                LoadProperty(_ProjectProperty, dr.GetInteger("ProjectId"))
              End If
              _CreatedBy = dr.GetString("CreatedBy")
              _CreationDateTime = dr.GetDateTime("CreatedOn")
              _LastModifiedBy = dr.GetString("LastModifiedBy")
              _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
              ' The lines come from the procedure's second result set.
              dr.NextResult()
              LoadProperty(_LinesProperty, ServiceQuoteLineList.GetList(dr, Me.IsProcessed))
              LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(System.Enum.GetName(GetType(TransactionType), TransactionType), criteria.Value))

              ' Read-only mode skips the rules. Otherwise the header OnFetch rules run, then the
              ' rules attached to the lines property.
              If Not criteria.ReadObjectMode Then
                CheckRules(ValidationRuleState.OnFetch)
                CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
              End If
            Else
              Throw New DoesNotExistException(GetType(ServiceQuote))
            End If

          End Using

        End Using

      End Using


    End Sub

    ''' <summary>
    ''' Insert and update use the same merge procedure, both with the not-posted flag.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
      DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
      DoInsertUpdate(False)
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ServiceQuote, Integer))

      Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' The delete is logged first, inside the same transaction scope as the delete call.
        ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
        Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[deleteServiceQuote]"

          cmd.Parameters.AddWithValue("@ServiceQuoteId", criteria.Value)

          cmd.ExecuteNonQuery()
        End Using

      End Using

    End Sub

    Private Sub DoInsertUpdate(IsPosted As Boolean)

      Using mgr As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[mergeServiceQuote]"

          Dim idParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ServiceQuoteId", Id)
          ' InputOutput, so the procedure can return the stored id, which is read back after
          ' execution.
          idParam.Direction = ParameterDirection.InputOutput

          ' The local time is sent and the value returned by the procedure is kept as the last
          ' modification time.
          Dim lastUpdatedParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now())
          lastUpdatedParam.Direction = ParameterDirection.InputOutput

          ' An automatic number is drawn only on the first save of an automatic quote, so later
          ' saves keep that number.
          If IsAutomatic AndAlso IsNew Then
            LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType()))
          End If
          cmd.Parameters.AddWithValue("@ServiceQuoteNumber", TransactionNumber)
          cmd.Parameters.AddWithValue("@Notes", Notes)
          cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
          cmd.Parameters.AddWithValue("@ServiceQuoteStatusId", ServiceQuoteStatus)
          cmd.Parameters.AddWithValue("@ServiceRequestId", Me.ServiceRequest)
          cmd.Parameters.AddWithValue("@ServiceItemId", Me.ServiceItem)
          cmd.Parameters.AddWithValue("@CustomerId", Customer)
          cmd.Parameters.AddWithValue("@Reference", Reference)
          cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
          cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
          cmd.Parameters.AddWithValue("@ProjectId", Project)
          ' Batch and sequence numbers are sent only when posting; otherwise DBNull is sent.
          cmd.Parameters.AddWithValue("@BatchNo", IIf(IsPosted, BatchNo, DBNull.Value))
          cmd.Parameters.AddWithValue("@SequenceNo", IIf(IsPosted, SequenceNo, DBNull.Value))

          cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
          cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
          cmd.ExecuteNonQuery()

          LoadProperty(_IdProperty, DirectCast(idParam.Value, Integer))
          _LastModifiedDateTime = DirectCast(lastUpdatedParam.Value, Date)
          _LastModifiedBy = Principal.CurrentPrincipal.UserName
          ' IsNew is still true during an insert, so the creation fields copy the modification
          ' time and user from this save.
          If IsNew Then
            _CreationDateTime = _LastModifiedDateTime
            _CreatedBy = _LastModifiedBy
          End If
          If IsPosted Then
            ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Process)
          Else
            ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
          End If

          ' Children are saved with the same posted flag, on the same connection and transaction
          ' scope as the header.
          FieldManager.UpdateChildren(Me, IsPosted)
        End Using
      End Using

    End Sub

#End Region ' Data Access

#Region " Transaction Document Interface "

    Private ReadOnly Property ITransactionDocument_TransactionType As Enumerations.TransactionType Implements ITransactionDocument.TransactionType
      Get
        Return TransactionType
      End Get
    End Property


    Private ReadOnly Property ITransactionDocument_SourceTransactionType As Enumerations.TransactionType Implements ITransactionDocument.SourceTransactionType
      Get
        Return TransactionType
      End Get
    End Property


    Private ReadOnly Property ITransactionDocument_TransactionId As Integer Implements ITransactionDocument.TransactionId
      Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property ITransactionDocument_AccountId As Integer Implements ITransactionDocument.AccountId
      Get
        ' Service quotes are not tied to an account, so 0 is reported.
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITransactionDocument_TransactionReference As String Implements ITransactionDocument.TransactionReference
      Get
        Return Me.TransactionNumber
      End Get
    End Property

#End Region ' Transaction Document Interface

    Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
      ' Turns the copy into a new quote with a fresh id and then reruns the OnFetch cascades so
      ' its request, item and customer fill in. The number is reset to the default automatic text
      ' when automatic numbering is on, or to empty otherwise.
      MarkNew()
      LoadProperty(_IdProperty, GetNextId())
      If UseAutomaticNumbering Then
        LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
        LoadProperty(_IsAutomaticProperty, True)
      Else
        LoadProperty(_TransactionNumberProperty, String.Empty)
      End If
      CheckRules(ValidationRuleState.OnFetch)
    End Sub

    Public Sub AssociateRequest(ByVal Request As Integer)
      ' The request is set with property checks bypassed, so CanWriteProperty cannot block it. The
      ' rules on the request property then run separately.
      Using (BypassPropertyChecks)
        Me.ServiceRequest = Request
      End Using
      CheckRules(_ServiceRequestProperty)
    End Sub

    Protected Overrides Sub DoProcess()

      ' An accepted quote cannot be processed without a service request. The exception is raised
      ' before any rule check or save.
      If Me.ServiceRequest <= 0 AndAlso ServiceQuoteStatus = ServiceQuoteStatus.Accepted Then
        Throw New Csla.Validation.ValidationException(String.Format("{0} is not valid and can not be processed", String.Format("{0:g}", TransactionType).ToFriendlyName), New System.Exception("Service request is required for an accepted service quote."))
      End If

      CheckRules(ValidationRuleState.OnUpdate)
      ' Every line is marked dirty so that UpdateChildren writes each one with the posted flag,
      ' not just the edited ones.
      Lines.ToList.ForEach(Sub(obj)
                             If Not obj.IsDirty Then
                               obj.MarkAsDirty()
                             End If
                           End Sub)
      ' Saves the header and lines as posted, which also writes the process log entry.
      DoInsertUpdate(True)

    End Sub

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)
      ' Line rules run only while list events are on. Bulk changes made with events off, as in
      ' ProjectValueUpdated and AddTemplateDocument, skip the check per change.
      If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is ServiceQuoteLineList Then
        CheckRules(_LinesProperty)
      End If
      ' An extended-property change marks that property changed on the quote so the header sees it
      ' as edited.
      If TypeOf e.ChildObject Is ExtendedPropertyList Then
        PropertyHasChanged(_ExtendedPropertiesProperty.Name)
      End If
    End Sub

    Public Sub AddTemplateDocument(ByVal templateId As Integer)

      Dim template As ServiceActionTemplate = ServiceActionTemplate.ReadObject(templateId)
      Dim restoreAllowEvents As Boolean = Lines.RaiseListChangedEvents
      Dim projectLevel As TransactionLevelMethod = Me.Defaults.SV.ProjectLevel

      ' Header project, reference and notes come from the template only while the quote has no
      ' lines, and only when the template supplies a value.
      If Lines.Count = 0 Then
        If projectLevel = TransactionLevelMethod.ByHeader AndAlso template.Project <> 0 Then
          Project = template.Project
        End If
        If Not String.IsNullOrWhiteSpace(template.Reference) Then
          Reference = template.Reference
        End If
        If Not String.IsNullOrWhiteSpace(template.Notes) Then
          Notes = template.Notes
        End If
      End If

      Try
        ' Events stay off while the lines are added, so the line rules do not fire for each new
        ' line. Each line is filled from its template line using the current project level.
        Lines.RaiseListChangedEvents = False
        For Each templateLine As ServiceActionTemplateLine In template.Lines
          Lines.AddNew(templateLine.LineType).TemplatePopulateLineData(templateLine, projectLevel)
        Next
      Finally
        Lines.RaiseListChangedEvents = restoreAllowEvents
        ' In Finally, so one change notice and one OnFetch cascade run after all lines are added,
        ' even if a line fails.
        PropertyHasChanged(_LinesProperty.Name)
        CheckRules(ValidationRuleState.OnFetch)
      End Try

    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      ' Ensures the service request can be updated after process
      If (Me.ServiceQuoteStatusOriginal = ServiceQuoteStatus.Pending AndAlso propertyName.Equals("ServiceRequest")) Then
        Return True
        ' Cannot modify the service item || customer if we have lines
      ElseIf Me.Lines.Count > 0 _
      AndAlso (propertyName.Equals("ServiceItem") OrElse propertyName.Equals("Customer")) Then
        Return False
        ' Cannot modify the service item || customer if we have a service request associated with the quote.
      ElseIf Me.ServiceRequest > 0 _
      AndAlso (propertyName.Equals("ServiceItem") OrElse propertyName.Equals("Customer")) Then
        Return False
        ' For Service items with a customer the customer cannot be updated
      ElseIf Me.ServiceItem > 0 _
      AndAlso Me.ServiceItemDetails.Customer.Id > 0 _
      AndAlso propertyName.Equals("Customer") Then
        Return False
      ElseIf propertyName.Equals("ServiceQuoteStatus") Then
        Return (Not Me.IsProcessed OrElse Me.AllowWriteAfterProcess)
      ElseIf (Me.IsProcessed AndAlso Me.ServiceQuoteStatusOriginal <> ServiceQuoteStatus.Pending AndAlso Not propertyName.Equals("ServiceQuoteStatus")) Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function
  End Class

End Namespace
