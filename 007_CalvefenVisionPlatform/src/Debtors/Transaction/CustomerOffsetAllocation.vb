' Models a customer offset allocation, in which a customer's open offset lines are fetched for a
' chosen window, adjustments are recorded and the whole set is processed as one posted document.
' Setting Customer runs rules that reset the line list. GetLines then fetches lines using the Show
' and AllocatedStartDate/AllocatedEndDate filters. Adjustments passed to AddAllocation and
' AddUnallocation are kept in two private lists, which drive IsDirty, the write locks in
' CanWriteProperty, the notes text and the OffsetAdjustments handed to the single debtor posting.
' Ordinary insert, update and delete are rejected, and data is persisted only through DoProcess,
' which calls DoInsertUpdate with IsPosted set to True.
Imports System.Data.SqlClient
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Constants
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors.Receipt
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

<Serializable()> _
Partial Public NotInheritable Class CustomerOffsetAllocation
    Inherits CalvefenTransactionBase(Of CustomerOffsetAllocation, CustomerOffsetAllocationLineList, CustomerOffsetAllocationLine)
    Implements ICustomerOffsetAllocationTransaction

#Region " Property Registration "

    ''' <summary>
    ''' It is loaded from GetNextId on create and replaced by the value that the stored procedure
    ''' hands back through its input-output parameter when the document is processed.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Customer"))
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference", String.Empty))
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes", "Notes", String.Empty))
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
    ''' <summary>
    ''' ShowUnallocated, ShowAllocated and the two allocated dates form the filter passed to
    ''' CustomerOffsetAllocationLineList.GetList, and CanWriteProperty freezes them whenever
    ''' CanGetLines is false.
    ''' </summary>
    Private Shared ReadOnly _ShowUnallocatedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ShowUnallocated"))
    Private Shared ReadOnly _ShowAllocatedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ShowAllocated"))
    Private Shared ReadOnly _AllocatedStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("AllocatedStartDate"))
    Private Shared ReadOnly _AllocatedEndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("AllocatedEndDate"))
    ''' <summary>
    ''' These two lists hold the pending adjustments. Their getters create them lazily, and their
    ''' counts alone decide IsDirty.
    ''' </summary>
    Private Shared ReadOnly _UnAllocationsProperty As PropertyInfo(Of List(Of CustomerOffsetAllocationLine)) = RegisterProperty(Of List(Of CustomerOffsetAllocationLine))(New PropertyInfo(Of List(Of CustomerOffsetAllocationLine))("UnAllocations"))
    Private Shared ReadOnly _AllocationsProperty As PropertyInfo(Of List(Of CustomerOffsetAllocationLine)) = RegisterProperty(Of List(Of CustomerOffsetAllocationLine))(New PropertyInfo(Of List(Of CustomerOffsetAllocationLine))("Allocations"))

#End Region

#Region "Properties"

#Region "Business"

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public Property Customer As Integer Implements ICustomerOffsetAllocationTransaction.Customer
        Get
            Return GetProperty(_CustomerProperty)
        End Get
        Set(value As Integer)
            ' The guard keeps an unchanged value away from SetProperty, so re-entering the same
            ' customer does not re-run CustomerValueUpdated, which replaces the fetched lines with
            ' an empty list.
            If (value <> Customer) Then
                SetProperty(_CustomerProperty, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Customer Offset Allocation Number
    ''' </summary>
    <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")> _
    Public Property CustomerOffsetAllocationNumber As String
        Get
            ' It shares storage with TransactionNumber, which is the value saved as
            ' @CustomerOffsetAllocationNumber.
            Return Me.TransactionNumber
        End Get
        Set(value As String)
            Me.TransactionNumber = value
        End Set
    End Property

#End Region

#End Region

#Region "Non transaction properties"

    Public Property ShowUnallocated As Boolean Implements ICustomerOffsetAllocationTransaction.ShowUnallocated
        Get
            Return GetProperty(_ShowUnallocatedProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ShowUnallocatedProperty, value)
        End Set
    End Property

    Public Property ShowAllocated As Boolean Implements ICustomerOffsetAllocationTransaction.ShowAllocated
        Get
            Return GetProperty(_ShowAllocatedProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ShowAllocatedProperty, value)
        End Set
    End Property

    Public Property AllocatedStartDate As Date Implements ICustomerOffsetAllocationTransaction.AllocatedStartDate
        Get
            Return GetProperty(_AllocatedStartDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_AllocatedStartDateProperty, value)
        End Set
    End Property

    Public Property AllocatedEndDate As Date Implements ICustomerOffsetAllocationTransaction.AllocatedEndDate
        Get
            Return GetProperty(_AllocatedEndDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_AllocatedEndDateProperty, value)
        End Set
    End Property

#End Region

#Region "Transaction Properties"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' The transaction date
    ''' </summary>
    ''' <value>Date. </value>
    ''' <remarks>Is important for security checks and segment and work day validations</remarks>
    ''' -----------------------------------------------------------------------------
    Public Property TransactionDate As Date Implements ICustomerOffsetAllocationTransaction.TransactionDate
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_TransactionDateProperty, value)
        End Set
    End Property

    Public Overrides ReadOnly Property TransactionType As TransactionType
        Get
            Return Core.Enumerations.TransactionType.CustomerOffsetAllocation
        End Get
    End Property

#End Region

#Region "Transaction Header Properties"

    ''' <summary>
    ''' The 25-character limit applies to Description, which reads and writes the Reference field.
    ''' </summary>
    <StringLength(25)> _
    Public Property Description As String Implements ICustomerOffsetAllocationTransaction.Description
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_ReferenceProperty, value)
        End Set
    End Property

    Public Property Notes() As String Implements ICustomerOffsetAllocationTransaction.Notes
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

#End Region

#Region "Transaction Locking Properties"

    ''' <summary>
    ''' The customer id is supplied as the lock key instead of this document's own Id.
    ''' </summary>
    Protected Overrides ReadOnly Property LockId As Integer
        Get
            Return Me.Customer
        End Get
    End Property

    ''' <summary>
    ''' Only the transaction date is offered for date checks; the allocated filter dates are never
    ''' included.
    ''' </summary>
    Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
        Get
            Return New List(Of Date) From {Me.TransactionDate}
        End Get
    End Property

#End Region

#Region "Properties to wrap cache access"

    Public ReadOnly Property CustomerDetails() As CustomerDetailInfo Implements ICustomerOffsetAllocationTransaction.CustomerDetails
        Get
            ' It is looked up by customer id from the shared detail cache on every access; the
            ' customer rules, the debtor posting and GetNotes all read through it.
            Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Customer)
        End Get
    End Property

#End Region

#Region "Transaction Lines"

    Private ReadOnly Property UnAllocations As List(Of CustomerOffsetAllocationLine)
        Get
            ' It is created on first read with LoadProperty, so an empty list appears without
            ' counting as a property change. A new or fetched object therefore starts with no
            ' pending adjustments.
            If FieldManager.FieldExists(_UnAllocationsProperty) = False Then
                LoadProperty(_UnAllocationsProperty, New List(Of CustomerOffsetAllocationLine))
            End If
            Return GetProperty(_UnAllocationsProperty)
        End Get
    End Property

    Private ReadOnly Property Allocations As List(Of CustomerOffsetAllocationLine)
        Get
            ' The same lazy creation as UnAllocations applies, so both lists always exist before
            ' IsDirty or GetNotes counts them.
            If FieldManager.FieldExists(_AllocationsProperty) = False Then
                Me.LoadProperty(_AllocationsProperty, New List(Of CustomerOffsetAllocationLine))
            End If
            Return GetProperty(_AllocationsProperty)
        End Get
    End Property

    Public Sub GetLines()
        ' It refuses to fetch when the gate fails, rather than silently discarding pending
        ' adjustments or fetching for a broken customer.
        If Me.CanGetLines = False Then
            Throw New NotSupportedException("Unable to fetch the offsets list as the list is already dirty or no customer selected, either save or cancel")
        End If

        ' The whole line list is replaced by a fresh fetch. The gate guarantees both adjustment
        ' lists are empty here, so no pending work is lost.
        SetProperty(_LinesProperty, CustomerOffsetAllocationLineList.GetList(Me.Customer, Me.ShowUnallocated, Me.ShowAllocated, Me.AllocatedStartDate, Me.AllocatedEndDate))
    End Sub

    Public Function CanGetLines() As Boolean
        ' It is true only for an unprocessed document with no pending adjustments and no broken
        ' rule on Customer. An invalid, prospective, inactive or foreign customer therefore blocks
        ' both fetching and editing the filters.
        Return Me.IsProcessed = False AndAlso Me.IsDirty = False AndAlso Me.BrokenRulesCollection.GetFirstBrokenRule(_CustomerProperty.Name) Is Nothing
    End Function

#End Region

#Region "Postings"

    Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal postings As List(Of IPostGLTransactionLine))
        MyBase.AddGeneralLedgerPostings(AutoPostings, postings)

    End Sub

    Protected Overrides ReadOnly Property DebtorLedgerPostings As System.Collections.Generic.IEnumerable(Of Core.Transaction.IPostDRTransactionLine)
        Get
            ' A single posting is made for the customer, with zeros for every amount argument and
            ' an exchange rate of 1. OffsetAdjustments is passed as the final argument, and the
            ' currency comes from the customer's group, which CustomerValidated requires to be the
            ' base currency.
            Return New List(Of Core.Transaction.IPostDRTransactionLine) From {
            DRPosting.NewObject(Customer, Id, 0, 0, 0, 0, 0, 0, Me.CustomerDetails.Group.Currency.Id, True, 1, Description, TransactionNumber, "", TransactionDate, TransactionType, OffsetAdjustments)}
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Messy method used to provide required offset adjustments required for post
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend ReadOnly Property OffsetAdjustments As List(Of ITransactionOffsetAdjustment)
        Get
            ' Un-allocations come first, sorted ascending by ActualAdjustment, followed by
            ' allocations in the order they were added. For example, un-allocations of 50, -20 and
            ' 10 come out as -20, 10, 50, then the allocations.
            Return New List(Of ITransactionOffsetAdjustment)(
                UnAllocations.OrderBy(Function(obj) obj.ActualAdjustment).
                     Concat(Allocations))
        End Get
    End Property

#End Region


    Protected Overrides Sub DoProcess()
        ' The check runs in the OnUpdate state. CustomerValueUpdated returns early whenever
        ' RuleState is not None, so this check does not reset the lines before they are saved.
        CheckRules(ValidationRuleState.OnUpdate)
        ' We need to mark all the lines dirty so that they go through and update
        Dim lineList As List(Of ITransactionLine) = (From obj In Lines
                                                     Select CType(obj, ITransactionLine)).ToList
        ' Lines that are already dirty are left as they are, and only clean ones are marked. This
        ' way the child update in DoInsertUpdate covers every fetched line, not just the edited
        ' ones.
        lineList.ForEach(Sub(obj As ITransactionLine)
                             If obj.IsDirty = False Then
                                 obj.MarkAsDirty()
                             End If
                         End Sub)

        ' Processing always passes True. This sends BatchNo and SequenceNo, marks the row as
        ' posted and logs a Process action rather than an Add.
        DoInsertUpdate(True)
    End Sub

#Region "Child Changed"

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        ' Only changes from the line list or one of its lines are re-raised, and they surface as a
        ' change of the Lines property.
        If TypeOf e.ChildObject Is CustomerOffsetAllocationLineList OrElse _
                     TypeOf e.ChildObject Is CustomerOffsetAllocationLine Then
            ' Mark the batch as being dirty, though this should be hidden behind the scenes
            ' We do not want to explicitly call mark as dirty as this will mark lines as being dirty. Simply output
            ' a property changed event for invalidation
            PropertyHasChanged(_LinesProperty.Name)
        End If
    End Sub

#End Region

#Region "Rule Checking"

    Protected Overrides Sub DoCheckRulesWithLocking()
        MyBase.DoCheckRulesWithLocking()
    End Sub

#End Region

#Region "Code to check valid transactions (no need to check for current security segment"
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' Dirtiness comes only from pending adjustments, not from field edits. A processed
            ' document is never dirty; otherwise it is dirty exactly when either list has an
            ' entry. Editing Notes or Description alone therefore leaves IsDirty false.
            Return Me.IsProcessed = False AndAlso (Me.Allocations.Count > 0 OrElse _
               Me.UnAllocations.Count > 0)
        End Get
    End Property
#End Region

#Region "Add Transactions"
    ''' <summary>
    ''' This method implements upon which list a transactions line good
    ''' </summary>
    Friend Sub AddUnallocation(transaction As CustomerOffsetAllocationLine)
        ' Entries are matched by the pair of Id and ParentTransactionId. An un-allocation that
        ' matches an existing allocation adjusts that allocation instead of being added as a
        ' second entry.
        If Allocations.Any(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId) Then
            'Already exists in the allocate section so just update it
            Dim updatedTransaction As CustomerOffsetAllocationLine = Allocations.First(Function(obj) obj.Id = transaction.Id AndAlso _
                                                                                                      obj.ParentTransactionId = transaction.ParentTransactionId)
            ' The incoming amount cancels the stored one when they sum to zero, and the entry is
            ' dropped. For example, an allocation with OffsetAmountAdjustment 30 and an incoming
            ' -30 leaves no entry.
            If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                'Remove the child
                Allocations.Remove(updatedTransaction)
            Else
                ' When the incoming ActualAdjustment is larger in magnitude than the stored
                ' ActualAdjustment, the entry moves to UnAllocations before its amount is updated.
                ' For example, stored 20 with incoming -50 moves the entry, while incoming -10
                ' updates it where it sits.
                If Math.Abs(transaction.ActualAdjustment) > Math.Abs(updatedTransaction.ActualAdjustment) Then
                    Allocations.Remove(updatedTransaction)
                    UnAllocations.Add(updatedTransaction)
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                Else
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                End If
            End If
        ElseIf UnAllocations.Any(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId) Then
            'Already exists in the unallocation section so just update it
            Dim updatedTransaction As CustomerOffsetAllocationLine = UnAllocations.First(Function(obj) obj.Id = transaction.Id AndAlso _
                                                                                                      obj.ParentTransactionId = transaction.ParentTransactionId)
            ' A repeat un-allocation either cancels to zero and is removed, or updates the amount
            ' in place; it never changes list.
            If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                'Remove the child
                UnAllocations.Remove(updatedTransaction)
            Else
                updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
            End If
        Else
            ' A pair not seen in either list is stored as given.
            UnAllocations.Add(transaction)
        End If

    End Sub

    ''' <summary>
    ''' This method implements upon which list a transactions line good
    ''' </summary>
    Friend Sub AddAllocation(transaction As CustomerOffsetAllocationLine)
        ' This mirrors AddUnallocation with the lists swapped: a matching un-allocation is
        ' adjusted first, then a matching allocation, otherwise the entry is added to Allocations.
        If UnAllocations.Any(Function(obj) obj.Id = transaction.Id AndAlso _
                             obj.ParentTransactionId = transaction.ParentTransactionId) Then
            'Already exists in the unallocate section so just update it
            Dim updatedTransaction As CustomerOffsetAllocationLine = UnAllocations.First(Function(obj) obj.Id = transaction.Id AndAlso _
                                                                                                  obj.ParentTransactionId = transaction.ParentTransactionId)
            If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                'Remove the child
                UnAllocations.Remove(updatedTransaction)
            Else
                ' For example, a stored un-allocation with ActualAdjustment -20 and an incoming
                ' allocation of 40 moves the entry to Allocations before updating it, whereas an
                ' incoming 15 updates it in UnAllocations.
                If Math.Abs(transaction.ActualAdjustment) > Math.Abs(updatedTransaction.ActualAdjustment) Then
                    UnAllocations.Remove(updatedTransaction)
                    Allocations.Add(updatedTransaction)
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                Else
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                End If

            End If
        ElseIf Allocations.Any(Function(obj) obj.Id = transaction.Id AndAlso _
                             obj.ParentTransactionId = transaction.ParentTransactionId) Then
            'Already exists in the allocation section so just update it
            Dim updatedTransaction As CustomerOffsetAllocationLine = Allocations.First(Function(obj) obj.Id = transaction.Id AndAlso _
                                                                                                  obj.ParentTransactionId = transaction.ParentTransactionId)
            ' A repeat allocation cancels to zero and is removed when the sum is zero; otherwise
            ' its amount is updated in place.
            If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                'Remove the child
                Allocations.Remove(updatedTransaction)
            Else
                updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
            End If
        Else
            Allocations.Add(transaction)
        End If
    End Sub

#End Region

#Region "Notes"

    Private Function GetNotes() As String
        ' The text starts from the user's Notes, and a titled section is appended for each list
        ' that has entries. The result is what DoInsertUpdate saves as @Notes, while the Notes
        ' property itself stays unchanged.
        Dim stringBuilder As New StringBuilder(Notes)
        If UnAllocations.Count > 0 Then
            stringBuilder.AppendLine()
            stringBuilder.AppendLine("UN-ALLOCATIONS")
            UnAllocations.ForEach(Sub(obj As CustomerOffsetAllocationLine)
                                      ' Each entry begins with a tab and the line's
                                      ' TransactionType, followed by whichever references are not
                                      ' blank.
                                      stringBuilder.Append(String.Format("{0}{1}:", ControlChars.Tab, obj.TransactionType))
                                      If String.IsNullOrWhiteSpace(obj.Reference) = False Then
                                          stringBuilder.Append(String.Format(" Reference ({0})", obj.Reference))
                                      End If
                                      If String.IsNullOrWhiteSpace(obj.ExternalReference) = False Then
                                          stringBuilder.Append(String.Format(" External Reference ({0})", obj.ExternalReference))
                                      End If
                                      ' The customer currency's NumberFormat is passed as the
                                      ' format provider, so {0:C} uses that currency's symbol and
                                      ' layout. The parent type id is cast to TransactionType and
                                      ' its enum name is turned into a friendly name.
                                      stringBuilder.Append(String.Format(Me.CustomerDetails.Group.Currency.NumberFormat, " Amount ({0:C}) from {1}:", obj.OffsetAmountAdjustment, CType(obj.ParentTransactionTypeId, TransactionType).ToString("g").ToFriendlyName))
                                      If String.IsNullOrWhiteSpace(obj.ParentTransactionReference) = False Then
                                          stringBuilder.Append(String.Format(" Reference ({0})", obj.ParentTransactionReference))
                                      End If
                                      If String.IsNullOrWhiteSpace(obj.ParentTransactionExternalReference) = False Then
                                          stringBuilder.Append(String.Format(" External Reference ({0})", obj.ParentTransactionExternalReference))
                                      End If
                                      stringBuilder.AppendLine()
                                  End Sub)
            ' A blank line closes the un-allocation section; the allocation section also opens
            ' with its own blank line.
            stringBuilder.AppendLine()
        End If
        If Allocations.Count > 0 Then
            stringBuilder.AppendLine()
            stringBuilder.AppendLine("ALLOCATIONS")
            Allocations.ForEach(Sub(obj As CustomerOffsetAllocationLine)
                                    stringBuilder.Append(String.Format("{0}{1}:", ControlChars.Tab, obj.TransactionType))
                                    If String.IsNullOrWhiteSpace(obj.Reference) = False Then
                                        stringBuilder.Append(String.Format(" Reference ({0})", obj.Reference))
                                    End If
                                    If String.IsNullOrWhiteSpace(obj.ExternalReference) = False Then
                                        stringBuilder.Append(String.Format(" External Reference ({0})", obj.ExternalReference))
                                    End If
                                    ' This matches the un-allocation format except that the amount
                                    ' reads "to" the parent transaction instead of "from".
                                    stringBuilder.Append(String.Format(Me.CustomerDetails.Group.Currency.NumberFormat, " Amount ({0:C}) to {1}:", obj.OffsetAmountAdjustment, CType(obj.ParentTransactionTypeId, TransactionType).ToString("g").ToFriendlyName))
                                    If String.IsNullOrWhiteSpace(obj.ParentTransactionReference) = False Then
                                        stringBuilder.Append(String.Format(" Reference ({0})", obj.ParentTransactionReference))
                                    End If
                                    If String.IsNullOrWhiteSpace(obj.ParentTransactionExternalReference) = False Then
                                        stringBuilder.Append(String.Format(" External Reference ({0})", obj.ParentTransactionExternalReference))
                                    End If
                                    stringBuilder.AppendLine()
                                End Sub)
        End If

        Return stringBuilder.ToString
    End Function

#End Region

#Region "Write Property Security"

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' Processed documents reject every write unless AllowWriteAfterProcess is set.
        If Me.IsProcessed AndAlso Me.AllowWriteAfterProcess = False Then
            Return False
        End If

        ' TransactionDate stays locked after processing even when AllowWriteAfterProcess allows
        ' other writes.
        If propertyName.Equals(_TransactionDateProperty.Name) AndAlso Me.IsProcessed = True Then
            Return False
        End If

        ' The customer cannot change while the line list has unsaved edits, which keeps lines from
        ' belonging to another customer.
        If propertyName.Equals(_CustomerProperty.Name) AndAlso Me.Lines.IsDirty Then
            Return False
        End If

        ' The filters are frozen while CanGetLines is false, which includes pending adjustments, a
        ' processed document and a broken Customer rule.
        If propertyName.Equals(_ShowUnallocatedProperty.Name) AndAlso Me.CanGetLines = False Then
            Return False
        End If

        If propertyName.Equals(_ShowAllocatedProperty.Name) AndAlso Me.CanGetLines = False Then
            Return False
        End If

        If propertyName.Equals(_AllocatedStartDateProperty.Name) AndAlso Me.CanGetLines = False Then
            Return False
        End If

        If propertyName.Equals(_AllocatedEndDateProperty.Name) AndAlso Me.CanGetLines = False Then
            Return False
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Priorities 0 and 1 make CustomerValueUpdated reset the lines before CustomerValidated
        ' reports on the customer's state.
        ValidationRules.AddRule(Of CustomerOffsetAllocation)(AddressOf CustomerValueUpdated, _CustomerProperty, 0)
        ValidationRules.AddRule(Of CustomerOffsetAllocation)(AddressOf CustomerValidated, _CustomerProperty, 1)

        ValidationRules.AddRule(Of CustomerOffsetAllocation)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)

        ' The arguments name the table, number column and id column to search for duplicates,
        ' along with the properties holding the number, the Id and the IsAutomatic flag.
        ValidationRules.AddRule(Of CustomerOffsetAllocation, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, _
                                New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[dr].[CustomerOffsetAllocation]", "CustomerOffsetAllocationNumber", "CustomerOffsetAllocationId", Nothing))

        ' The date rule is attached to the end date only. The two dependencies re-run it whenever
        ' ShowAllocated or AllocatedStartDate changes.
        ValidationRules.AddRule(Of CustomerOffsetAllocation)(AddressOf ValidateAllocatedDates, _AllocatedEndDateProperty)

        ValidationRules.AddDependentProperty(_ShowAllocatedProperty, _AllocatedEndDateProperty)
        ValidationRules.AddDependentProperty(_AllocatedStartDateProperty, _AllocatedEndDateProperty)

    End Sub

    Private Shared Function ValidateAllocatedDates(ByVal target As CustomerOffsetAllocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The rule applies only when allocated lines are shown. An end date one day before the
        ' start date fails, while equal dates pass.
        If target.ShowAllocated AndAlso target.AllocatedEndDate < target.AllocatedStartDate Then
            e.Description = "End date must be later or equal to start date or start date less than or equal to end date"
            Return False
        End If
        Return True
    End Function

    Private Shared Function CustomerValidated(ByVal target As CustomerOffsetAllocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Processed documents skip these checks, so a posted record still loads cleanly after its
        ' customer has become inactive or invalid.
        If target.IsProcessed Then
            Return True
        End If

        ' The checks stop at the first failure, so their order decides which message the user
        ' sees.
        If target.CustomerDetails.IsValid = False Then
            e.Description = "Customer is not valid"
            Return False
        End If
        If (target.CustomerDetails.IsProspective = True) Then
            e.Description = "Prospective customer is not allowed to have transactions"
            Return False
        End If
        If target.CustomerDetails.Active = False Then
            e.Description = "Customer is not active"
            Return False
        ElseIf target.CustomerDetails.Group.Currency.IsBaseCurrency = False Then
            e.Description = "Foreign customers are not allowed"
            Return False
        End If
        Return True
    End Function


    Private Shared Function CustomerValueUpdated(ByVal target As CustomerOffsetAllocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The rule acts only while RuleState is None and the document is unprocessed. In that case
        ' it swaps in an empty line list via LoadProperty, which drops lines fetched for the
        ' previous customer without raising a change.
        If target.RuleState <> ValidationRuleState.None OrElse _
                target.IsProcessed Then
            Return True
        End If
        target.LoadProperty(_LinesProperty, CustomerOffsetAllocationLineList.NewList)
        Return True
    End Function


#End Region

#Region "Web Service Factory Methods"

    Private Sub New()
        'private constructor to disallow unauthorized 
    End Sub

    Protected Overrides Sub DataPortal_Create()
        ' New documents get the next Id, the system date, both Show filters on, and a window from
        ' one month before the transaction date up to that date.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
        LoadProperty(_ShowUnallocatedProperty, True)
        LoadProperty(_ShowAllocatedProperty, True)
        ' AddMonths clamps to the end of the month. A transaction date of the 31st therefore gives
        ' a start on the last day of a shorter previous month.
        LoadProperty(_AllocatedStartDateProperty, TransactionDate.AddMonths(-1))
        LoadProperty(_AllocatedEndDateProperty, TransactionDate)
        LoadProperty(_LinesProperty, CustomerOffsetAllocationLineList.NewList)
        MyBase.DataPortal_Create()

        'we need to mark the object as old to save the invocation of the command object. The 
        'DP_Insert will be invoked automatically by default
        MarkOld()
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerOffsetAllocation, Integer))
        Using c = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = c.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[dr].[getCustomerOffsetAllocation]"

                command.Parameters.AddWithValue("@CustomerOffsetAllocationId", criteria.Value)

                Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                    ' A missing row raises DoesNotExistException rather than returning an empty
                    ' object.
                    If dr.Read = False Then
                        Throw New DoesNotExistException(Me.GetType)
                    End If
                    With dr
                        LoadProperty(_IdProperty, .GetInteger("CustomerOffsetAllocationId"))
                        LoadProperty(_TransactionNumberProperty, .GetString("CustomerOffsetAllocationNumber"))
                        ' IsAutomatic is set on fetch whenever automatic numbering is in use,
                        ' regardless of how the stored number was made.
                        If UseAutomaticNumbering Then
                            LoadProperty(_IsAutomaticProperty, True)
                        End If
                        LoadProperty(_ReferenceProperty, .GetString("Reference"))
                        LoadProperty(_NotesProperty, .GetString("Notes"))
                        LoadProperty(_ShowAllocatedProperty, .GetBoolean("ShowAllocated"))
                        LoadProperty(_ShowUnallocatedProperty, .GetBoolean("ShowUnAllocated"))
                        LoadProperty(_AllocatedStartDateProperty, .GetDateTime("AllocatedStartDate"))
                        LoadProperty(_AllocatedEndDateProperty, .GetDateTime("AllocatedEndDate"))
                        LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
                        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                        ' Posted rows are marked processed, which engages the write locks in
                        ' CanWriteProperty and the early exits in the customer rules.
                        If .GetBoolean("IsPosted") Then
                            MarkProcessed()
                        End If
                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        ' The second result set holds the lines, which are read through the same
                        ' reader.
                        .NextResult()
                        LoadProperty(_LinesProperty, CustomerOffsetAllocationLineList.GetList(dr))
                        ' Rules are checked in the OnFetch state, so CustomerValueUpdated skips
                        ' its reset and keeps the lines just loaded.
                        CheckRules(ValidationRuleState.OnFetch)
                    End With
                End Using
            End Using
        End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        ' Both insert and update refuse to run, so the only path that writes to the database is
        ' DoProcess calling DoInsertUpdate.
        Throw New NotImplementedException("Cannot save this object, can only process")
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        Throw New NotImplementedException("Cannot save this object, can only process")
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete()
        Throw New NotImplementedException("Cannot delete this object")
    End Sub

    ''' <summary>
    ''' The header is saved through one stored procedure, and then the line children are updated.
    ''' IsPosted decides whether batch numbers are sent and which log action is written.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
        Using c = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = c.Connection.CreateCommand
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[dr].[addCustomerOffsetAllocation]"

                With command
                    ' Id and LastModifiedOn are input-output parameters, and their returned values
                    ' are read back after the call.
                    Dim objId = .Parameters.AddWithValue("@CustomerOffsetAllocationId", Id)
                    objId.Direction = ParameterDirection.InputOutput
                    Dim dtCreated = .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    dtCreated.Direction = ParameterDirection.InputOutput

                    ' The auto number is only generated when required by the save and not for a process only operation
                    If Me.IsAutomatic Then
                        LoadProperty(_TransactionNumberProperty, Common.TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    ' When numbering is automatic, this is the number assigned just above, so the
                    ' stored row and the object agree.
                    .Parameters.AddWithValue("@CustomerOffsetAllocationNumber", TransactionNumber)
                    .Parameters.AddWithValue("@CustomerId", Customer)
                    .Parameters.AddWithValue("@Reference", Description)
                    .Parameters.AddWithValue("@TransactionDate", Me.TransactionDate)
                    ' The composed notes, with the allocation and un-allocation sections appended,
                    ' are what get stored.
                    .Parameters.AddWithValue("@Notes", GetNotes())
                    .Parameters.AddWithValue("@ShowUnAllocated", ShowUnallocated)
                    .Parameters.AddWithValue("@ShowAllocated", ShowAllocated)
                    .Parameters.AddWithValue("@AllocatedStartDate", AllocatedStartDate)
                    .Parameters.AddWithValue("@AllocatedEndDate", AllocatedEndDate)
                    .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    .Parameters.AddWithValue("@IsPosted", IsPosted)
                    .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    ' Batch and sequence numbers are sent only for posted saves.
                    If (IsPosted) Then
                        .Parameters.AddWithValue("@BatchNo", BatchNo)
                        .Parameters.AddWithValue("@SequenceNo", SequenceNo)
                    End If

                    .ExecuteNonQuery()

                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    ' The created fields are set equal to the modified fields on every call, using
                    ' the timestamp returned by the procedure.
                    _LastModifiedDateTime = Convert.ToDateTime(dtCreated.Value)
                    LoadProperty(_IdProperty, Convert.ToInt32(objId.Value))
                    _CreatedBy = _LastModifiedBy
                    _CreationDateTime = _LastModifiedDateTime

                    If IsPosted Then
                        Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, ApplicationLogAction.Process)
                    Else
                        Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, ApplicationLogAction.Add)
                    End If

                    ' This runs after the header Id has been reloaded from the output parameter,
                    ' and IsPosted is passed on to the child updates.
                    FieldManager.UpdateChildren(Me, IsPosted)

                End With
            End Using
        End Using
    End Sub

#End Region

End Class

End Namespace
