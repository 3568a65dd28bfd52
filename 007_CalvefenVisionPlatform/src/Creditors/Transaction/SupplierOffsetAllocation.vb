' Models a supplier offset allocation: it loads a supplier's offset lines, records which offsets
' are being allocated or un-allocated, and then processes them in one step. The flow runs in
' order: choose a supplier and set the filters, call GetLines, then let AddAllocation and
' AddUnallocation collect the changes in two private lists. DoProcess then writes the header
' through a stored procedure with generated notes and saves every line. The two lists also drive
' IsDirty, which makes CanGetLines and CanWriteProperty refuse reloads and supplier or filter
' changes while changes are pending. The object can't be inserted, updated or deleted through the
' data portal; it can only be processed.
Imports System.Collections.Generic
Imports System.Text
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Transaction business object keyed by the platform's transaction base. Its line list holds
    ''' the fetched offsets, while Allocations and UnAllocations hold only the changes made since
    ''' the lines were loaded.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SupplierOffsetAllocation
        Inherits CalvefenTransactionBase(Of SupplierOffsetAllocation, SupplierOffsetAllocationLineList, SupplierOffsetAllocationLine)
        Implements ISupplierOffsetAllocationTransaction

#Region "Properties"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Supplier"))
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference", String.Empty))
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes", "Notes", String.Empty))
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
        Private Shared ReadOnly _ShowUnallocatedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ShowUnallocated"))
        Private Shared ReadOnly _ShowAllocatedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ShowAllocated"))
        Private Shared ReadOnly _AllocatedStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("AllocatedStartDate"))
        Private Shared ReadOnly _AllocatedEndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("AllocatedEndDate"))
        ''' <summary>
        ''' The two list fields are created on first read by the private properties below, not by
        ''' the create or fetch methods.
        ''' </summary>
        Private Shared ReadOnly _UnAllocationsProperty As PropertyInfo(Of List(Of SupplierOffsetAllocationLine)) = RegisterProperty(Of List(Of SupplierOffsetAllocationLine))(New PropertyInfo(Of List(Of SupplierOffsetAllocationLine))("UnAllocations"))
        Private Shared ReadOnly _AllocationsProperty As PropertyInfo(Of List(Of SupplierOffsetAllocationLine)) = RegisterProperty(Of List(Of SupplierOffsetAllocationLine))(New PropertyInfo(Of List(Of SupplierOffsetAllocationLine))("Allocations"))


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Shadows Property Supplier As Integer Implements ISupplierOffsetAllocationTransaction.Supplier
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(value As Integer)
                ' Only a real change reaches SetProperty, so assigning the same supplier again
                ' doesn't run the supplier rules, and SupplierValueUpdated won't clear the loaded
                ' lines.
                If value <> Supplier Then
                    SetProperty(_SupplierProperty, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' This property is now obsolete and TransactionNumber should now be used instead
        ''' </summary>
        <System.Obsolete("This property is now obsolete and TransactionNumber should now be used instead")>
        Public Property SupplierOffsetAllocationNumber As String
            Get
                Return TransactionNumber
            End Get
            Set(value As String)
                TransactionNumber = value
            End Set
        End Property

        Public Shadows Property ShowUnallocated As Boolean Implements ISupplierOffsetAllocationTransaction.ShowUnallocated
            Get
                Return GetProperty(_ShowUnallocatedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowUnallocatedProperty, value)
            End Set
        End Property

        Public Shadows Property ShowAllocated As Boolean Implements ISupplierOffsetAllocationTransaction.ShowAllocated
            Get
                Return GetProperty(_ShowAllocatedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowAllocatedProperty, value)
            End Set
        End Property

        Public Shadows Property AllocatedStartDate As Date Implements ISupplierOffsetAllocationTransaction.AllocatedStartDate
            Get
                Return GetProperty(_AllocatedStartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_AllocatedStartDateProperty, value)
            End Set
        End Property

        Public Shadows Property AllocatedEndDate As Date Implements ISupplierOffsetAllocationTransaction.AllocatedEndDate
            Get
                Return GetProperty(_AllocatedEndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_AllocatedEndDateProperty, value)
            End Set
        End Property

        Public Shadows Property TransactionDate As Date Implements ISupplierOffsetAllocationTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Public Overrides ReadOnly Property TransactionType As TransactionType
            Get
                Return Enumerations.TransactionType.SupplierOffsetAllocation
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes the Reference field, limited to 25 characters by the attribute.
        ''' </summary>
        <StringLength(25)>
        Public Property Description As String Implements ISupplierOffsetAllocationTransaction.Description
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Public Shadows Property Notes As String Implements ISupplierOffsetAllocationTransaction.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The base class locks on the supplier id, so the lock covers the chosen supplier rather
        ''' than this transaction's own id.
        ''' </summary>
        Protected Overrides ReadOnly Property LockId As Integer
            Get
                Return Supplier
            End Get
        End Property

        ''' <summary>
        ''' The only date checked against the base class's date rules is the transaction date; the
        ''' allocated filter dates are not checked.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                Return New List(Of Date)(New Date() {TransactionDate})
            End Get
        End Property

        ''' <summary>
        ''' Each read fetches the supplier details from the shared cache by supplier id. The rules,
        ''' the ledger posting and each line of GetNotes all read it again rather than holding a
        ''' copy.
        ''' </summary>
        Public Shadows ReadOnly Property SupplierDetails As SupplierDetailInfo Implements ISupplierOffsetAllocationTransaction.SupplierDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of SupplierDetailInfo)(Supplier)
            End Get
        End Property

        ''' <summary>
        ''' Created lazily with LoadProperty, so the first read makes no change notification and
        ''' doesn't mark the object changed.
        ''' </summary>
        Private ReadOnly Property UnAllocations As List(Of SupplierOffsetAllocationLine)
            Get
                If Not FieldManager.FieldExists(_UnAllocationsProperty) Then
                    LoadProperty(_UnAllocationsProperty, New List(Of SupplierOffsetAllocationLine))
                End If
                Return GetProperty(_UnAllocationsProperty)
            End Get
        End Property

        Private ReadOnly Property Allocations As List(Of SupplierOffsetAllocationLine)
            Get
                If Not FieldManager.FieldExists(_AllocationsProperty) Then
                    LoadProperty(_AllocationsProperty, New List(Of SupplierOffsetAllocationLine))
                End If
                Return GetProperty(_AllocationsProperty)
            End Get
        End Property

#End Region

#Region "Business Methods"
        ''' <summary>
        ''' Replaces the line list with the supplier's offsets, filtered by the two show flags and
        ''' the allocated date range. SetProperty is used so that bindings are notified.
        ''' </summary>
        Public Sub GetLines()
            ' Refuses when the object is processed, when changes are pending or when the supplier
            ' fails a rule, so unsaved allocation changes are never overwritten by a reload.
            If Not CanGetLines() Then Throw New NotSupportedException("Unable to fetch the offsets list as the list is already dirty or no supplier selected, either save or cancel")

            SetProperty(_LinesProperty, SupplierOffsetAllocationLineList.GetList(Supplier, ShowUnallocated, ShowAllocated, AllocatedStartDate, AllocatedEndDate))
        End Sub

        Public Function CanGetLines() As Boolean
            ' IsDirty here means the allocation lists are non-empty. Header edits such as notes
            ' don't block a reload; only pending allocation or un-allocation changes do.
            Return (Not IsProcessed AndAlso Not IsDirty AndAlso BrokenRulesCollection.GetFirstBrokenRule(_SupplierProperty.Name) Is Nothing)
        End Function

        ''' <summary>
        ''' Only calls the base method and adds no postings of its own for the general ledger.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
        End Sub

        ''' <summary>
        ''' Builds exactly one creditor posting for the supplier in the supplier group's currency.
        ''' Every numeric amount argument is zero, and OffsetAdjustments carries the individual
        ''' offset changes.
        ''' </summary>
        Protected Overrides ReadOnly Property CreditorLedgerPostings As IEnumerable(Of IPostCRTransactionLine)
            Get
                Dim oReturn As New List(Of IPostCRTransactionLine)

                oReturn.Add(CRPosting.NewObject(Supplier, Id, 0, 0, 0, 0, 0, 0, SupplierDetails.Group.Currency.Id, True, 1, Description, TransactionNumber, "", TransactionDate, TransactionType, OffsetAdjustments))

                Return oReturn
            End Get
        End Property

        ''' <summary>
        ''' Un-allocations come first, sorted ascending by ActualAdjustment, and allocations follow
        ''' in the order they were added. For example, un-allocations with adjustments 10, -30 and
        ''' -5 come out as -30, -5, 10, followed by the allocations.
        ''' </summary>
        Friend ReadOnly Property OffsetAdjustments As List(Of ITransactionOffsetAdjustment)
            Get
                Return New List(Of ITransactionOffsetAdjustment)(
                    UnAllocations.OrderBy(Function(obj) obj.ActualAdjustment).ToList().
                    Concat(Allocations))
            End Get
        End Property

        ''' <summary>
        ''' Processing checks the update rules first, then saves the header as posted. It is the
        ''' only path that writes to the database, because the data portal insert and update methods
        ''' throw.
        ''' </summary>
        Protected Overloads Overrides Sub DoProcess()
            CheckRules(Validation.ValidationRuleState.OnUpdate)

            ' Every line is forced dirty, so that the later FieldManager.UpdateChildren call saves
            ' each line and not just the edited ones.
            Lines.ToList().ConvertAll(Of ITransactionLine)(Function(obj) obj).ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
            ' Passing True makes the header save with BatchNo and SequenceNo and logs a Process
            ' entry.
            DoInsertUpdate(True)

        End Sub

        ''' <summary>
        ''' When the line list or any single line changes, a change for the Lines property is
        ''' raised, so bindings and rules tied to Lines see edits made inside the lines.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is SupplierOffsetAllocationLineList OrElse _
                TypeOf e.ChildObject Is SupplierOffsetAllocationLine Then
                PropertyHasChanged(_LinesProperty.Name)
            End If
        End Sub

        Protected Overrides Sub DoCheckRulesWithLocking()
            MyBase.DoCheckRulesWithLocking()
        End Sub

        ''' <summary>
        ''' True only while unprocessed and at least one allocation or un-allocation is pending.
        ''' Edits to header fields alone don't make the object dirty.
        ''' </summary>
        Public Overrides ReadOnly Property IsDirty As Boolean
            Get
                Return Not IsProcessed AndAlso (Allocations.Count > 0 OrElse UnAllocations.Count > 0)
            End Get
        End Property

        ''' <summary>
        ''' Records an un-allocation for a line, identified by Id together with ParentTransactionId.
        ''' If the line already has a pending allocation, the two are netted: cancelling amounts
        ''' drop the entry. A larger un-allocation moves the entry to UnAllocations, and a smaller
        ''' one only updates its amount. For example, a pending allocation with
        ''' OffsetAmountAdjustment 50 met by an ActualAdjustment of -50 is removed. Met by -80
        ''' instead (80 &gt; 50), it moves to UnAllocations with UpdateOffsetAmount(-80).
        ''' </summary>
        Friend Sub AddUnallocation(ByVal transaction As SupplierOffsetAllocationLine)
            If Allocations.Any(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId) Then
                Dim updatedTransaction = Allocations.First(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId)
                ' When the incoming adjustment plus the pending offset amount is zero, the two
                ' cancel out, and nothing is left to post for this line.
                If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                    Allocations.Remove(updatedTransaction)
                ElseIf Math.Abs(transaction.ActualAdjustment) > Math.Abs(updatedTransaction.ActualAdjustment) Then
                    Allocations.Remove(updatedTransaction)
                    ' The existing entry object is moved rather than the incoming one, so the
                    ' record kept in the lists stays the same instance.
                    UnAllocations.Add(updatedTransaction)
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                Else
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                End If
            ElseIf UnAllocations.Any(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId) Then
                Dim updatedTransaction = UnAllocations.First(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId)
                If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                    UnAllocations.Remove(updatedTransaction)
                Else
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                End If
            Else
                ' A first change for this line is stored as given, with no netting.
                UnAllocations.Add(transaction)
            End If
        End Sub

        ''' <summary>
        ''' Mirror of AddUnallocation with the two lists swapped. A pending un-allocation is
        ''' cancelled, moved to Allocations when the new amount is larger in absolute value, or
        ''' otherwise updated in place. A repeat allocation nets within Allocations.
        ''' </summary>
        Friend Sub AddAllocation(ByVal transaction As SupplierOffsetAllocationLine)
            If UnAllocations.Any(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId) Then
                Dim updatedTransaction = UnAllocations.First(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId)
                ' A zero sum means the new allocation exactly reverses the pending un-allocation,
                ' so the entry is simply dropped.
                If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                    UnAllocations.Remove(updatedTransaction)
                ElseIf Math.Abs(transaction.ActualAdjustment) > Math.Abs(updatedTransaction.ActualAdjustment) Then
                    UnAllocations.Remove(updatedTransaction)
                    Allocations.Add(updatedTransaction)
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                Else
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                End If
            ElseIf Allocations.Any(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId) Then
                Dim updatedTransaction = Allocations.First(Function(obj) obj.Id = transaction.Id AndAlso obj.ParentTransactionId = transaction.ParentTransactionId)
                If transaction.ActualAdjustment + updatedTransaction.OffsetAmountAdjustment = 0 Then
                    Allocations.Remove(updatedTransaction)
                Else
                    updatedTransaction.UpdateOffsetAmount(transaction.ActualAdjustment)
                End If
            Else
                ' No pending entry exists for this Id and parent pair, so the incoming line
                ' becomes a new allocation.
                Allocations.Add(transaction)
            End If
        End Sub

        ''' <summary>
        ''' Builds the notes that are stored on save: the user's Notes text, followed by an
        ''' un-allocations section and an allocations section, each written only when its list is
        ''' non-empty. A line reads, for example, a tab, the transaction type, optional references,
        ''' then " Amount (&lt;currency&gt;) from &lt;parent type&gt;:" and optional parent
        ''' references.
        ''' </summary>
        Private Function GetNotes() As String
            Dim oReturn As New StringBuilder(Notes)

            If UnAllocations.Count > 0 Then
                oReturn.AppendLine()
                oReturn.AppendLine("UN-ALLOCATIONS")
                UnAllocations.ForEach(Sub(obj)
                                          ' Each entry starts on a tab-indented line with its
                                          ' transaction type. Blank or whitespace-only references
                                          ' are left out, not printed empty.
                                          oReturn.Append(String.Format("{0}{1}:", vbTab, obj.TransactionType))
                                          If Not String.IsNullOrWhiteSpace(obj.Reference) Then
                                              oReturn.Append(String.Format(" Reference ({0})", obj.Reference))
                                          End If
                                          If Not String.IsNullOrWhiteSpace(obj.ExternalReference) Then
                                              oReturn.Append(String.Format(" External Reference ({0})", obj.ExternalReference))
                                          End If
                                          ' The supplier currency's NumberFormat is the format
                                          ' provider, so {0:C} uses that currency's symbol and
                                          ' decimals. ToFriendlyName turns the parent type's enum
                                          ' name into readable text.
                                          oReturn.Append(String.Format(SupplierDetails.Group.Currency.NumberFormat, " Amount ({0:C}) from {1}:", obj.OffsetAmountAdjustment, obj.ParentTransactionTypeId.ToString().ToFriendlyName))
                                          If Not String.IsNullOrWhiteSpace(obj.ParentTransactionReference) Then
                                              oReturn.Append(String.Format(" Reference ({0})", obj.ParentTransactionReference))
                                          End If
                                          If Not String.IsNullOrWhiteSpace(obj.ParentTransactionExternalReference) Then
                                              oReturn.Append(String.Format(" External Reference ({0})", obj.ParentTransactionExternalReference))
                                          End If
                                          oReturn.AppendLine()
                                      End Sub)
                ' The extra blank line separates the un-allocation section from the allocation
                ' section that may follow.
                oReturn.AppendLine()
            End If

            If Allocations.Count > 0 Then
                oReturn.AppendLine()
                oReturn.AppendLine("ALLOCATIONS")
                Allocations.ForEach(Sub(obj)
                                        oReturn.Append(String.Format("{0}{1}:", vbTab, obj.TransactionType))
                                        If Not String.IsNullOrWhiteSpace(obj.Reference) Then
                                            oReturn.Append(String.Format(" Reference ({0})", obj.Reference))
                                        End If
                                        If Not String.IsNullOrWhiteSpace(obj.ExternalReference) Then
                                            oReturn.Append(String.Format(" External Reference ({0})", obj.ExternalReference))
                                        End If
                                        ' Same layout as the un-allocation lines, except that the
                                        ' amount is described as going "to" the parent
                                        ' transaction.
                                        oReturn.Append(String.Format(SupplierDetails.Group.Currency.NumberFormat, " Amount ({0:C}) to {1}:", obj.OffsetAmountAdjustment, obj.ParentTransactionTypeId.ToString().ToFriendlyName))
                                        If Not String.IsNullOrWhiteSpace(obj.ParentTransactionReference) Then
                                            oReturn.Append(String.Format(" Reference ({0})", obj.ParentTransactionReference))
                                        End If
                                        If Not String.IsNullOrWhiteSpace(obj.ParentTransactionExternalReference) Then
                                            oReturn.Append(String.Format(" External Reference ({0})", obj.ParentTransactionExternalReference))
                                        End If
                                        oReturn.AppendLine()
                                    End Sub)
            End If

            Return oReturn.ToString()
        End Function

        ''' <summary>
        ''' Once processed, every property is read-only unless AllowWriteAfterProcess is set. Even
        ''' then, the transaction date stays locked.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsProcessed AndAlso Not AllowWriteAfterProcess Then Return False

            If propertyName.Equals(_TransactionDateProperty.Name) Then
                If IsProcessed Then Return False
            ElseIf propertyName.Equals(_SupplierProperty.Name) Then
                ' The supplier can't change while the line list has unsaved edits, since a new
                ' supplier would clear those lines.
                If Lines.IsDirty Then Return False
            ElseIf propertyName.Equals(_ShowUnallocatedProperty.Name) Then
                ' The show flags and the allocated date range are only writable while the lines
                ' could be reloaded. This keeps the filters matching the list that is shown while
                ' changes are pending.
                If Not CanGetLines() Then Return False
            ElseIf propertyName.Equals(_ShowAllocatedProperty.Name) Then
                If Not CanGetLines() Then Return False
            ElseIf propertyName.Equals(_AllocatedStartDateProperty.Name) Then
                If Not CanGetLines() Then Return False
            ElseIf propertyName.Equals(_AllocatedEndDateProperty.Name) Then
                If Not CanGetLines() Then Return False
            End If

            ' Properties not handled above, and any that pass their check, fall back to the base
            ' class rules.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "Validation Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority 0 runs before priority 1, so the line list is cleared for a new supplier
            ' before the supplier is validated.
            ValidationRules.AddRule(Of SupplierOffsetAllocation)(AddressOf SupplierValueUpdated, _SupplierProperty, 0)
            ValidationRules.AddRule(Of SupplierOffsetAllocation)(AddressOf SupplierValidated, _SupplierProperty, 1)
            ValidationRules.AddRule(Of SupplierOffsetAllocation)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ' Rejects a duplicate transaction number, checked against the number column of the
            ' supplier offset allocation table, unless automatic numbering applies.
            ValidationRules.AddRule(Of SupplierOffsetAllocation, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[cr].[SupplierOffsetAllocation]", "SupplierOffsetAllocationNumber", "SupplierOffsetAllocationId", Nothing))

            ' The date range rule is attached to the end date. The two dependent properties re-run
            ' it whenever ShowAllocated or the start date changes.
            ValidationRules.AddRule(Of SupplierOffsetAllocation)(AddressOf ValidateAllocatedDates, _AllocatedEndDateProperty)
            ValidationRules.AddDependentProperty(_ShowAllocatedProperty, _AllocatedEndDateProperty)
            ValidationRules.AddDependentProperty(_AllocatedStartDateProperty, _AllocatedEndDateProperty)
        End Sub

        ''' <summary>
        ''' Only enforced while allocated items are shown. Equal start and end dates pass, and a
        ''' start date after the end date fails.
        ''' </summary>
        Private Shared Function ValidateAllocatedDates(target As SupplierOffsetAllocation, e As Csla.Validation.RuleArgs) As Boolean

            If target.ShowAllocated AndAlso _
                target.AllocatedEndDate < target.AllocatedStartDate Then
                e.Description = "End date must be later or equal to start date or start date less than or equal to end date"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Processed transactions skip the check, so a supplier that later becomes inactive or
        ''' invalid doesn't break a posted transaction loaded later. The checks run in order, and
        ''' only the first failure is reported.
        ''' </summary>
        Private Shared Function SupplierValidated(ByVal target As SupplierOffsetAllocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            If Not target.SupplierDetails.IsValid Then
                e.Description = "Supplier is not valid"
                Return False
            ElseIf Not target.SupplierDetails.Active Then
                e.Description = "Supplier is not active"
                Return False
            ElseIf Not target.SupplierDetails.Group.Currency.IsBaseCurrency Then
                e.Description = "Foreign Suppliers are not allowed"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Acts only on a real change of the supplier property for an unprocessed transaction. It
        ''' swaps in an empty line list, so offsets from the previous supplier can't be processed
        ''' against the new one.
        ''' </summary>
        Private Shared Function SupplierValueUpdated(ByVal target As SupplierOffsetAllocation, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged OrElse _
                target.IsProcessed Then Return True

            ' LoadProperty replaces the list without raising a property change, so the reset
            ' itself doesn't re-trigger rules.
            target.LoadProperty(_LinesProperty, SupplierOffsetAllocationLineList.NewList())

            Return True
        End Function

#End Region

#Region " Common "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Looks up the id for a transaction number with a parameterised scalar query, then loads
        ''' the object through the id-based GetObject. A number with no matching row raises
        ''' DoesNotExistException.
        ''' </summary>
        Public Shared Function GetObject(ByVal sourceObject As ITransaction, transactionNumber As String) As SupplierOffsetAllocation
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "SupplierOffsetAllocationId", _
                                                    "[cr].[SupplierOffsetAllocation]", _
                                                    "SupplierOffsetAllocationNumber"), _
                                                   "@TransactionNumber", transactionNumber)

            If id.HasValue Then
                Return GetObject(sourceObject, id.Value)
            Else
                Throw New DoesNotExistException(GetType(SupplierOffsetAllocation))
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Used by CSLA.Net when a new object is created.
        ''' </summary>
        ''' <remarks>Used by CSLA.NET</remarks>
        Protected Overrides Sub DataPortal_Create()
            ' New objects take their id from GetNextId up front. DoInsertUpdate sends it as an
            ' input-output parameter and reads back the id the procedure returns.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            LoadProperty(_ShowUnallocatedProperty, True)
            LoadProperty(_ShowAllocatedProperty, True)
            ' The allocated filter defaults to the month ending on the transaction date.
            ' AddMonths(-1) clamps to the end of a shorter month, so a date on the 31st after a
            ' 30-day month starts the range on the 30th.
            LoadProperty(_AllocatedStartDateProperty, TransactionDate.AddMonths(-1))
            LoadProperty(_AllocatedEndDateProperty, TransactionDate)

            LoadProperty(_LinesProperty, SupplierOffsetAllocationLineList.NewList())

            MyBase.DataPortal_Create()
            ' After the base setup, the new object is marked old.
            MarkOld()
        End Sub

        ''' <summary>
        ''' Load this object from the database given it's identifier.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierOffsetAllocation, Integer))
            ' Reads the header from the first result set and the lines from the next one. A
            ' missing header row raises DoesNotExistException.
            Using oManager As ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As System.Data.SqlClient.SqlCommand = oManager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierOffsetAllocation]"

                    cmd.Parameters.AddWithValue("@SupplierOffsetAllocationId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then

                            With dr
                                LoadProperty(_IdProperty, .GetInteger("SupplierOffsetAllocationId"))
                                LoadProperty(_TransactionNumberProperty, .GetString("SupplierOffsetAllocationNumber"))
                                ' IsAutomatic is only switched on when automatic numbering is in
                                ' use; otherwise the loaded number is kept as entered.
                                If UseAutomaticNumbering Then
                                    LoadProperty(_IsAutomaticProperty, True)
                                End If

                                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                                LoadProperty(_NotesProperty, .GetString("Notes"))
                                LoadProperty(_ShowAllocatedProperty, .GetBoolean("ShowAllocated"))
                                LoadProperty(_ShowUnallocatedProperty, .GetBoolean("ShowUnAllocated"))

                                LoadProperty(_AllocatedStartDateProperty, .GetDateTime("AllocatedStartDate"))
                                LoadProperty(_AllocatedEndDateProperty, .GetDateTime("AllocatedEndDate"))
                                LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
                                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                                ' A posted record is marked processed, which makes
                                ' CanWriteProperty lock the object and makes the supplier rules
                                ' skip their checks.
                                If .GetBoolean("IsPosted") Then MarkProcessed()

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Moves the reader to the second result set before building the
                                ' line list from it.
                                .NextResult()
                                LoadProperty(_LinesProperty, SupplierOffsetAllocationLineList.GetList(dr))

                                ' Rules are run with the fetch state, so SupplierValueUpdated
                                ' leaves the loaded lines in place.
                                CheckRules(Validation.ValidationRuleState.OnFetch)
                            End With

                        Else
                            Throw New DoesNotExistException(GetType(SupplierOffsetAllocation))
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saving through the data portal is blocked; the only write path is DoProcess, which calls
        ''' DoInsertUpdate directly.
        ''' </summary>
        <Csla.Transactional(Csla.TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Here to handle only processing the transaction, not adding or updating
            Throw New NotImplementedException("Cannot save this object, can only process")
        End Sub

        <Csla.Transactional(Csla.TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            ' Here to handle only processing the transaction, not adding or updating
            Throw New NotImplementedException("Cannot save this object, can only process")
        End Sub

        <Csla.Transactional(Csla.TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete()
            Throw New NotImplementedException("Cannot delete this object")
        End Sub

        ''' <summary>
        ''' Writes the header through the add procedure, then saves the children. The id and
        ''' last-modified parameters are input-output, so the procedure's values come back into the
        ''' object after the call.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
            Using oManager As ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As System.Data.SqlClient.SqlCommand = oManager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[addSupplierOffsetAllocation]"

                    With cmd.Parameters.AddWithValue("@SupplierOffsetAllocationId", Id)
                        .Direction = ParameterDirection.InputOutput
                    End With

                    With cmd.Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                        .Direction = ParameterDirection.InputOutput
                    End With

                    ' An automatic number is drawn just before the write, so a number is only used
                    ' up when a save is actually attempted.
                    If IsAutomatic Then
                        LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(GetType(SupplierOffsetAllocation)))
                    End If
                    cmd.Parameters.AddWithValue("@SupplierOffsetAllocationNumber", TransactionNumber)

                    cmd.Parameters.AddWithValue("@SupplierId", Supplier)
                    cmd.Parameters.AddWithValue("@Reference", Description)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    ' The stored notes are the generated text from GetNotes, not just the user's
                    ' Notes property.
                    cmd.Parameters.AddWithValue("@Notes", GetNotes)

                    cmd.Parameters.AddWithValue("@ShowUnAllocated", ShowUnallocated)
                    cmd.Parameters.AddWithValue("@ShowAllocated", ShowAllocated)

                    cmd.Parameters.AddWithValue("@AllocatedStartDate", AllocatedStartDate)

                    cmd.Parameters.AddWithValue("@AllocatedEndDate", AllocatedEndDate)

                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)

                    cmd.Parameters.AddWithValue("@IsPosted", IsPosted)

                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)

                    cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                    ' Batch and sequence numbers are sent only for a posted save; for an unposted
                    ' save the procedure receives no such parameters.
                    If IsPosted Then
                        cmd.Parameters.AddWithValue("@BatchNo", BatchNo)
                        cmd.Parameters.AddWithValue("@SequenceNo", SequenceNo)
                    End If

                    cmd.ExecuteNonQuery()

                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    ' The timestamp comes from the procedure's output value, not from the Date.Now
                    ' that was sent in.
                    _LastModifiedDateTime = CType(cmd.Parameters("@LastModifiedOn").Value, Date)

                    LoadProperty(_IdProperty, CInt(cmd.Parameters("@SupplierOffsetAllocationId").Value))
                    _CreatedBy = _LastModifiedBy
                    _CreationDateTime = _LastModifiedDateTime

                    If IsPosted Then
                        ' The log records a Process action for posted saves and an Add action
                        ' otherwise.
                        ApplicationLog.WriteEntry(Id, GetType(SupplierOffsetAllocation), ApplicationLogAction.Process)
                    Else
                        ApplicationLog.WriteEntry(Id, GetType(SupplierOffsetAllocation), ApplicationLogAction.Add)
                    End If

                    ' Children are saved last, once the header id is known, and IsPosted is passed
                    ' on to them.
                    FieldManager.UpdateChildren(Me, IsPosted)

                End Using

            End Using
        End Sub

#End Region

    End Class

End Namespace
