' Holds what a user enters to get suggested purchase orders: locations, suppliers, transaction
' date and number, a sales-history window and order-entry options. It also holds the list of
' suggested order headers built from these settings. GetObject runs DataPortal_Fetch, which reads
' no stored row and loads defaults derived from the system date; RefreshList or RefreshListTopUp
' then reloads SuggestedOrders from this object. Lines can be moved between headers, and
' GenerateOrdersReadyToProcess turns headers with selected lines into PurchaseOrder objects.
' Validation rules keep the history dates, frequency and forward date in step with
' TransactionDate, and CanWriteProperty locks fields whose feature is switched off.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Calvefen.Vision.Platform.Data

Namespace Creditors.Transaction

    <Serializable()> _
    Partial Public NotInheritable Class PurchaseOrderSuggest
        Inherits CalvefenGeneralBusinessBase(Of PurchaseOrderSuggest)

        ''' <summary>
        ''' Stored in HistoryType. DataPortal_Fetch starts it at Movement, and CanWriteProperty lets
        ''' it be written only while UseTransactionHistory is True.
        ''' </summary>
        Public Enum SalesHistoryType
            Movement = 0
            Orders = 1
        End Enum

#Region " Business Properties / Methods "

        'Object ID
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Every instance reports the same identity, 1. DataPortal_Fetch takes no key and
                ' builds the object from defaults.
                Return 1
            End Get
        End Property

#Region " Properties "


        ''' <summary>
        ''' DataPortal_Fetch loads the literal "-2" here and into Suppliers, and no other code in
        ''' this class changes either value.
        ''' </summary>
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        <Required()> _
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
        <Required()> _
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        <Required()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' MoveSupplierProductRecordsToAnotherSupplier also reads this flag. It decides whether a
        ''' target header must match the location of the moved lines or location 0.
        ''' </summary>
        Private Shared ReadOnly _OneOrderPerLocationProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OneOrderPerLocation)
        ''' <summary>
        ''' Determines if we group lines into orders depending on the Location that sells the item.
        ''' </summary>
        Public Property OneOrderPerLocation() As Boolean
            Get
                Return GetProperty(_OneOrderPerLocationProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_OneOrderPerLocationProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' When this is False, CanWriteProperty makes the start, end, frequency and history-type
        ''' fields read-only, and ValidTransactionFrequency and ValidTransactionHistoryDates pass
        ''' without checking.
        ''' </summary>
        Private Shared ReadOnly _UseTransactionHistoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseTransactionHistory)
        Public Property UseTransactionHistory() As Boolean
            Get
                Return GetProperty(_UseTransactionHistoryProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseTransactionHistoryProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TransactionHistoryStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionHistoryStartDate)
        Public Property TransactionHistoryStartDate() As Date
            Get
                Return GetProperty(_TransactionHistoryStartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionHistoryStartDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _TransactionHistoryEndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionHistoryEndDate)
        Public Property TransactionHistoryEndDate() As Date
            Get
                Return GetProperty(_TransactionHistoryEndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionHistoryEndDateProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' UpdateTransactionHistoryDateRelatedProperties recomputes this whenever a rule on either
        ''' history date runs, so a typed value is replaced the next time those dates are checked.
        ''' </summary>
        Private Shared ReadOnly _TransactionHistoryFrequencyInDaysProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionHistoryFrequencyInDays)
        Public Property TransactionHistoryFrequencyInDays() As Integer
            Get
                Return GetProperty(_TransactionHistoryFrequencyInDaysProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TransactionHistoryFrequencyInDaysProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Governs OrderEntryForwardDate: when False, that date is read-only and
        ''' ValidForwardOrderEntryDate passes without comparing.
        ''' </summary>
        Private Shared ReadOnly _UseOrderEntryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseOrderEntry)
        Public Property UseOrderEntry() As Boolean
            Get
                Return GetProperty(_UseOrderEntryProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseOrderEntryProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ShowAllSupplierProductsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowAllSupplierProducts)
        Public Property ShowAllSupplierProducts() As Boolean
            Get
                Return GetProperty(_ShowAllSupplierProductsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowAllSupplierProductsProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _OrderEntryForwardDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.OrderEntryForwardDate)
        Public Property OrderEntryForwardDate() As Date
            Get
                Return GetProperty(_OrderEntryForwardDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_OrderEntryForwardDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _HistoryTypeProperty As PropertyInfo(Of PurchaseOrderSuggest.SalesHistoryType) = RegisterProperty(Of PurchaseOrderSuggest.SalesHistoryType)(Function(c) c.HistoryType)
        Public Property HistoryType() As PurchaseOrderSuggest.SalesHistoryType
            Get
                Return GetProperty(_HistoryTypeProperty)
            End Get
            Set(value As PurchaseOrderSuggest.SalesHistoryType)
                SetProperty(_HistoryTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Project and AnalysisCode become read-only when the cached default level is None.
        ''' IsRequired enforces them only when the CR defaults force them.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded as "Automatic" when PurchaseOrder numbers come from the auto generator. In that
        ''' case CanWriteProperty makes it read-only and ValidTransactionNumber skips its check.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        <Required()> _
        <StringLength(25)> _
        Public Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TransactionNumberProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        <StringLength(25)> _
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

#End Region

#Region " Child object ids "

        ''' <summary>
        ''' Has no setter. Only RefreshList and RefreshListTopUp replace the whole list, through
        ''' LoadProperty; the other methods add headers to, or remove them from, the current list.
        ''' </summary>
        Private Shared ReadOnly _SuggestedOrdersProperty As PropertyInfo(Of PurchaseOrderHeaderSuggestList) = RegisterProperty(Of PurchaseOrderHeaderSuggestList)(Function(c) c.SuggestedOrders)
        Public ReadOnly Property SuggestedOrders() As PurchaseOrderHeaderSuggestList
            Get
                Return GetProperty(_SuggestedOrdersProperty)
            End Get
        End Property

#End Region

#Region " Security "

        ''' <summary>
        ''' Returns the shared CanAccess result, the same test GetObject applies before fetching.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return CanAccess()
            End Get
        End Property

#End Region

        Private Shared ReadOnly _DefaultsProperty As PropertyInfo(Of Common.DefaultManager) = RegisterProperty(Of Common.DefaultManager)(Function(c) c.Defaults)
        Public ReadOnly Property Defaults() As Common.DefaultManager
            Get
                ' Created on first read. LoadProperty stores it without running rules or marking
                ' the object as changed.
                If Not FieldManager.FieldExists(_DefaultsProperty) Then
                    LoadProperty(_DefaultsProperty, New Common.DefaultManager)
                End If
                Return GetProperty(_DefaultsProperty)
            End Get
        End Property

        ''' <summary>
        ''' True only when the user may both add and access PurchaseOrder, no broken rule from
        ''' GetAllBrokenRules has Error severity, and at least one header has a selected line.
        ''' Warnings and information rules do not block. IsValid is overridden to True, so this
        ''' method reads the broken rules itself.
        ''' </summary>
        Public Function CanGenerateOrders() As Boolean
            If PurchaseOrder.CanAdd AndAlso
             PurchaseOrder.CanAccess Then
                If Not GetAllBrokenRules.Any(Function(obj) obj.Severity = Csla.Validation.RuleSeverity.Error) Then
                    Return SuggestedOrders.Any(Function(obj) obj.HasSelectedLines())
                End If
            End If
            Return False
        End Function

        ' Process the Suggested Orders into Actual Orders.
        Public Iterator Function GenerateOrdersReadyToProcess() As IEnumerable(Of PurchaseOrder)
            ' An iterator, so orders are built lazily as the caller enumerates and headers without
            ' selected lines are skipped. Enumerating the result a second time calls
            ' GenerateOrderReadyToProcess again for each header.
            For Each suggest As PurchaseOrderHeaderSuggest In Me.SuggestedOrders
                If suggest.HasSelectedLines() Then
                    Yield suggest.GenerateOrderReadyToProcess()
                End If
            Next
        End Function

        Public Sub RefreshList()
            ' Passes False and no exclusion list to GetList, unlike the top-up variant. The new
            ' list is loaded without rule checks, so its rules are run straight after in the
            ' OnFetch state.
            LoadProperty(_SuggestedOrdersProperty, PurchaseOrderHeaderSuggestList.GetList(Me, False, Nothing))
            Me.SuggestedOrders.CheckRules(ValidationRuleState.OnFetch)
        End Sub

        Public Sub RefreshListTopUp(ByVal productsNotIncluded As List(Of Integer), ByVal sourceRecord As PurchaseOrderHeaderSuggest)
            ' Reloads with the top-up flag set and the given product ids excluded. When no headers
            ' come back, a clone of sourceRecord with its lines cleared is added so that header
            ' still appears. The clone, not sourceRecord, is the one emptied.
            LoadProperty(_SuggestedOrdersProperty, PurchaseOrderHeaderSuggestList.GetList(Me, True, productsNotIncluded))
            If Me.SuggestedOrders.Count = 0 Then
                'Need to add the top up record
                Dim toCopy As PurchaseOrderHeaderSuggest = sourceRecord.Clone
                toCopy.SuggestedOrderLines.Clear()
                Me.SuggestedOrders.Add(toCopy)
            End If
            Me.SuggestedOrders.CheckRules(ValidationRuleState.OnFetch)
        End Sub

        Public Function MoveSupplierProductRecordsToAnotherSupplier(ByVal productRecords As List(Of Integer),
                                                                    ByVal recordParent As PurchaseOrderHeaderSuggest,
                                                                    ByVal newSupplierId As Integer) As PurchaseOrderHeaderSuggest
            Dim firstOrNewOrder As PurchaseOrderHeaderSuggest = Nothing
            If productRecords.Count > 0 Then
                ' CutItems is given the record ids and returns the lines it took from
                ' recordParent. If it returns none, nothing is pasted and the method returns
                ' Nothing.
                Dim pastingProducts As List(Of PurchaseOrderLineSuggest) = recordParent.SuggestedOrderLines.CutItems(productRecords)
                If pastingProducts.Count > 0 Then
                    'Now we have the "New Supplier ID" and the records we are wanting to "Paste" on the supplier
                    firstOrNewOrder = Me.SuggestedOrders.FirstOrDefault(Function(obj) obj.SupplierId = newSupplierId AndAlso obj.LocationId = If(Me.OneOrderPerLocation, pastingProducts(0).LocationId, 0))
                    If firstOrNewOrder Is Nothing Then
                        'Create an order for this supplier
                        firstOrNewOrder = PurchaseOrderHeaderSuggest.GetObject(newSupplierId, Me.OneOrderPerLocation, If(Me.OneOrderPerLocation, pastingProducts(0).LocationId, 0))
                        Me.SuggestedOrders.Add(firstOrNewOrder)
                    End If
                    firstOrNewOrder.SuggestedOrderLines.PasteItems(pastingProducts)
                    ' A header left with no lines by the move is dropped from the list.
                    If recordParent.SuggestedOrderLines.Count = 0 Then
                        Me.SuggestedOrders.Remove(recordParent)
                    End If
                End If
            End If
            ' Nothing when productRecords is empty or no lines were cut; otherwise the header that
            ' received the lines, whether it already existed or was just added.
            Return firstOrNewOrder
        End Function

        ''' <summary>
        ''' Deletes the stored suggest state for one supplier and location, limited to the current
        ''' user's UserId. The parameterless overload below removes all of that user's state through
        ''' a different procedure.
        ''' </summary>
        Public Sub ClearOrderState(ByVal SupplierId As Integer, ByVal LocationId As Integer)
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deleteSinglePurchaseOrderSuggestState]"
                    Dim params As SqlClient.SqlParameterCollection = cmd.Parameters
                    params.AddWithValue("@SupplierId", SupplierId)
                    params.AddWithValue("@LocationId", LocationId)
                    params.AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Public Sub ClearOrderState()
            ' Runs the same procedure as the first step of DoInsertUpdate, but on its own, outside
            ' any save or transaction attribute.
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseOrderSuggestState]"
                    Dim params As SqlClient.SqlParameterCollection = cmd.Parameters
                    params.AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Validations "

        ''' <summary>
        ''' Always reports valid, whatever rules are broken. The broken rules are still recorded,
        ''' and CanGenerateOrders reads them directly.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order and the first False wins; a property not locked here falls
        ''' through to the base class. ValidTransactionNumber also calls this, so an auto-numbered
        ''' TransactionNumber skips the last-character check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            'transaction number
            If propertyName.Equals(_TransactionNumberProperty.Name) Then
                If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder)) Then
                    Return False
                End If
            End If

            'Project
            If propertyName.Equals(_ProjectProperty.Name) Then
                If DefaultInfo.GetCachedObject.ProjectLevel = Enumerations.TransactionLevelMethod.None Then
                    Return False
                End If
            End If

            'Analysis Code
            If propertyName.Equals(_AnalysisCodeProperty.Name) Then
                If DefaultInfo.GetCachedObject.AnalysisCodeLevel = Enumerations.TransactionLevelMethod.None Then
                    Return False
                End If
            End If

            'Transaction History
            If UseTransactionHistory = False Then
                If propertyName.Equals(_TransactionHistoryStartDateProperty.Name) OrElse
                    propertyName.Equals(_TransactionHistoryEndDateProperty.Name) OrElse
                    propertyName.Equals(_TransactionHistoryFrequencyInDaysProperty.Name) OrElse
                    propertyName.Equals(_HistoryTypeProperty.Name) Then
                    Return False
                End If
            End If

            'Order Entry Lines
            If UseOrderEntry = False Then
                If propertyName.Equals(_OrderEntryForwardDateProperty.Name) Then
                    Return False
                End If
            End If

            'else
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
            ' Priority 1 places the transaction number check after the rules added at the default
            ' priority.
            ValidationRules.AddRule(AddressOf PurchaseOrderSuggest.ValidTransactionNumber, _TransactionNumberProperty, 1)
            ValidationRules.AddRule(AddressOf Me.IsRequired, _ProjectProperty)
            ValidationRules.AddRule(AddressOf Me.IsRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(AddressOf PurchaseOrderSuggest.ValidTransactionFrequency, _TransactionHistoryFrequencyInDaysProperty)
            ' These dependencies re-run the history and forward-date rules when
            ' UseTransactionHistory, UseOrderEntry or TransactionDate changes. Switching a feature
            ' on or moving the transaction date therefore re-validates dates the user did not
            ' edit.
            ValidationRules.AddDependentProperty(_UseTransactionHistoryProperty, _TransactionHistoryFrequencyInDaysProperty)
            ' Both the recalculation and the date check are attached to each history date. Every
            ' check of a start or end date therefore also rewrites the frequency and re-checks it.
            ValidationRules.AddRule(AddressOf UpdateTransactionHistoryDateRelatedProperties, _TransactionHistoryStartDateProperty)
            ValidationRules.AddRule(AddressOf PurchaseOrderSuggest.ValidTransactionHistoryDates, _TransactionHistoryStartDateProperty)
            ValidationRules.AddDependentProperty(_UseTransactionHistoryProperty, _TransactionHistoryStartDateProperty)
            ValidationRules.AddRule(AddressOf UpdateTransactionHistoryDateRelatedProperties, _TransactionHistoryEndDateProperty)
            ValidationRules.AddRule(AddressOf PurchaseOrderSuggest.ValidTransactionHistoryDates, _TransactionHistoryEndDateProperty)
            ValidationRules.AddDependentProperty(_UseTransactionHistoryProperty, _TransactionHistoryEndDateProperty)
            ValidationRules.AddRule(AddressOf ValidForwardOrderEntryDate, _OrderEntryForwardDateProperty)
            ValidationRules.AddDependentProperty(_UseOrderEntryProperty, _OrderEntryForwardDateProperty)
            ValidationRules.AddDependentProperty(_TransactionDateProperty, _TransactionHistoryStartDateProperty)
            ValidationRules.AddDependentProperty(_TransactionDateProperty, _TransactionHistoryEndDateProperty)
            ValidationRules.AddDependentProperty(_TransactionDateProperty, _TransactionHistoryFrequencyInDaysProperty)
            ValidationRules.AddDependentProperty(_TransactionDateProperty, _OrderEntryForwardDateProperty)

        End Sub

        ''' <summary>
        ''' Fails when order entry is on and the forward date is not strictly after the transaction
        ''' date. With a transaction date of 15 May, the fetch default of 16 Jun passes, while 15
        ''' May itself fails.
        ''' </summary>
        Private Shared Function ValidForwardOrderEntryDate(ByVal target As PurchaseOrderSuggest, ByVal e As RuleArgs) As Boolean
            If target.UseOrderEntry AndAlso target.OrderEntryForwardDate <= target.TransactionDate Then
                e.Description = "The order entry forward date cannot be less than or equal to the transaction date."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A missing number, or one whose last character is not numeric, fails: "PO123" passes and
        ''' "PO12A" fails. The check is skipped when CanWriteProperty refuses the field, which
        ''' covers the "Automatic" placeholder.
        ''' </summary>
        Private Shared Function ValidTransactionNumber(ByVal target As PurchaseOrderSuggest, ByVal e As RuleArgs) As Boolean
            If target.CanWriteProperty(e.PropertyName) Then
                If String.IsNullOrEmpty(target.TransactionNumber) OrElse Not IsNumeric(target.TransactionNumber.Last.ToString) Then
                    e.Description = "Last character must be numeric"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Enforced only while history is used, and zero fails as well as negatives. Start and end
        ''' one day apart give 1/3, which rounds to 0 and is rejected; two days apart give 0.67,
        ''' which rounds to 1 and passes.
        ''' </summary>
        Private Shared Function ValidTransactionFrequency(ByVal target As PurchaseOrderSuggest, ByVal e As RuleArgs) As Boolean
            If target.UseTransactionHistory AndAlso target.TransactionHistoryFrequencyInDays <= 0 Then
                e.Description = "The order frequency must be greater than zero."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only the rule's own property is checked: it must be strictly before TransactionDate and
        ''' on the correct side of the other history date, and equal start and end dates pass.
        ''' Example with transaction date 15 May: end 30 Apr passes, end 15 May fails, and start 1
        ''' May against end 30 Apr fails.
        ''' </summary>
        Private Shared Function ValidTransactionHistoryDates(ByVal target As PurchaseOrderSuggest, ByVal e As RuleArgs) As Boolean
            If target.UseTransactionHistory Then
                If e.PropertyName.Equals(_TransactionHistoryEndDateProperty.Name) Then
                    If target.TransactionHistoryEndDate >= target.TransactionDate Then
                        e.Description = "The transaction history end date cannot be greater than or equal to the transaction date."
                        Return False
                    End If
                    If target.TransactionHistoryEndDate < target.TransactionHistoryStartDate Then
                        e.Description = "The transaction history end date cannot be less than the transaction history start date."
                        Return False
                    End If
                End If

                If e.PropertyName.Equals(_TransactionHistoryStartDateProperty.Name) Then
                    If target.TransactionHistoryStartDate >= target.TransactionDate Then
                        e.Description = "The transaction history start date cannot be greater than or equal to the transaction date."
                        Return False
                    End If
                    If target.TransactionHistoryStartDate > target.TransactionHistoryEndDate Then
                        e.Description = "The transaction history start date cannot be greater than the transaction history end date."
                        Return False
                    End If
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Always returns True, so it never breaks a rule itself; its only job is to keep the
        ''' frequency in step with the dates.
        ''' </summary>
        Private Shared Function UpdateTransactionHistoryDateRelatedProperties(ByVal target As PurchaseOrderSuggest, ByVal e As RuleArgs) As Boolean
            ' BypassPropertyChecks lets the frequency be written even when CanWriteProperty would
            ' refuse it (history off), and without starting its rules from inside this rule.
            Using target.BypassPropertyChecks
                With target
                    ' Like the fetch default, this stores a third of the whole day difference:
                    ' 1 Feb to 30 Apr gives 29. An end before the start gives a negative
                    ' value, which ValidTransactionFrequency rejects the next time it runs while
                    ' history is used.
                    .TransactionHistoryFrequencyInDays = Convert.ToInt32((.TransactionHistoryEndDate.Date - .TransactionHistoryStartDate.Date).TotalDays / 3)
                End With
            End Using
            ' The frequency rules are then run once explicitly, because the bypassed write did not
            ' run them.
            target.ValidationRules.CheckRules(_TransactionHistoryFrequencyInDaysProperty.Name)
            Return True
        End Function

        ''' <summary>
        ''' Shared by Project and AnalysisCode; the property name picks which CR default flag and
        ''' value to test. When the flag is off, or the rule is attached to any other property,
        ''' nothing is checked and the rule passes.
        ''' </summary>
        Private Shared Function IsRequired(ByVal target As PurchaseOrderSuggest, ByVal e As RuleArgs) As Boolean
            Dim CRInfo As DefaultInfo = DefaultManager.GetManager.CR
            Dim force As Boolean = False
            Dim value As Object = Nothing
            Select Case e.PropertyName
                Case _ProjectProperty.Name
                    force = CRInfo.ForceProject
                    value = target.Project
                Case _AnalysisCodeProperty.Name
                    force = CRInfo.ForceAnalysisCode
                    value = target.AnalysisCode
            End Select
            If force Then
                If Not New Validation.RequiredAttribute().IsValid(value) Then
                    e.Description = String.Format("{0} is required", e.PropertyName.ToFriendlyName)
                    Return False
                End If
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws SecurityException before any fetch if CanAccess fails. The message names the Edit
        ''' action and this type.
        ''' </summary>
        Public Shared Function GetObject() As PurchaseOrderSuggest
            If Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(PurchaseOrderSuggest).Name))
            End If

            Return DataPortal.Fetch(Of PurchaseOrderSuggest)()
        End Function

#End Region

#Region " Data Access "

        ' called to load an existing business object
        Private Overloads Sub DataPortal_Fetch()

            'Need to initialise the default manager cache so that the main manager object is always DefaultObiectInfo.
            DefaultInfo.InvalidateCache(False)

            ' Order matters here. TransactionDate is loaded first because the history window and
            ' forward date are derived from it, and each later date from the one before.
            ' LoadProperty runs no rules, hence the CheckRules call at the end.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_SuppliersProperty, "-2")
            ' Shows the placeholder "Automatic" when PurchaseOrder numbers are generated;
            ' otherwise the field starts empty for the user to fill.
            LoadProperty(_TransactionNumberProperty, If(TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder)), "Automatic", ""))
            LoadProperty(_OneOrderPerLocationProperty, False)
            LoadProperty(_UseTransactionHistoryProperty, True)
            LoadProperty(_UseOrderEntryProperty, True)
            LoadProperty(_HistoryTypeProperty, SalesHistoryType.Movement)
            LoadProperty(_ShowAllSupplierProductsProperty, False)
            ' For a mid-month transaction date the window starts on the first of the month three
            ' months back, e.g. 15 May gives 1 May, then 1 Feb. The day offset is applied
            ' before AddMonths, so month-end dates also give the first.
            LoadProperty(_TransactionHistoryStartDateProperty, TransactionDate.AddDays(1 - TransactionDate.Day).AddMonths(-3))
            ' The end is three months after the start, less one day: 1 Feb gives 1 May, then 30
            ' Apr.
            LoadProperty(_TransactionHistoryEndDateProperty, TransactionHistoryStartDate.AddMonths(3).AddDays(-1))
            ' Uses the same third-of-the-span formula as the rule. In a leap year, 1 Feb to 30 Apr
            ' is 89 days, or 29.67, which Convert.ToInt32 rounds to 30.
            LoadProperty(_TransactionHistoryFrequencyInDaysProperty, Convert.ToInt32((TransactionHistoryEndDate.Date - TransactionHistoryStartDate.Date).TotalDays / 3))
            ' One month and one day ahead, so 15 May gives 16 Jun and the default passes
            ' ValidForwardOrderEntryDate. For 31 Jan, AddMonths clamps to the last day of
            ' February, and the extra day gives 1 Mar.
            LoadProperty(_OrderEntryForwardDateProperty, TransactionDate.AddMonths(1).AddDays(1))
            CheckRules()
        End Sub

        ' called to insert a new business object into the database
        <Transactional(TransactionalTypes.TransactionScope, 600)> _
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update do the same work inside a TransactionScope with a 600-second
            ' timeout, so the state delete and the child saves commit or roll back together.
            DoInsertUpdate()
        End Sub

        ' called to update an existing business object in the database
        <Transactional(TransactionalTypes.TransactionScope, 600)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        Private Sub DoInsertUpdate()
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The current user's stored state is deleted first. UpdateChildren then saves
                    ' the child objects inside the same connection scope, so rows left by an
                    ' earlier save are removed before the children are written.
                    cmd.CommandText = "[cr].[deletePurchaseOrderSuggestState]"
                    Dim params As SqlClient.SqlParameterCollection = cmd.Parameters
                    params.AddWithValue("@UserId", Security.Principal.CurrentPrincipal().UserId)
                    cmd.ExecuteNonQuery()
                End Using
                FieldManager.UpdateChildren()
            End Using
        End Sub

#End Region

    End Class

End Namespace
