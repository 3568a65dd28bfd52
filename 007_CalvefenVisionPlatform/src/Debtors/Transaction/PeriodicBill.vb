' Models a recurring sales bill that holds a schedule, start and next-due dates, expiry settings,
' occurrence counts and a flag choosing whether each run raises a sales order or a sales invoice.
' A top-level instance is an editable template: it cannot be processed and reports no batch or
' sequence number. An instance fetched through the Friend GetObject overload becomes a CSLA child,
' and only such a child creates its document in DoProcess, keeping the new id for
' ProduceDocumentTransactionId. Changing the schedule or start date of a new bill asks a database
' function for the next due date. Data is read by the getPeriodicBill procedure, with lines in its
' second result set, and the bill-specific values are sent for saving through AddMergeParameters.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation
Imports e = Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Transaction

    ''' <summary>
    ''' Serializable so that the CSLA data portal and ObjectCloner.CloneAsNew (used by
    ''' FetchAndClone) can copy instances.
    ''' </summary>
    <Serializable()> _
    Public Class PeriodicBill
        Inherits SalesTransaction(Of PeriodicBill, PeriodicBillLineList, PeriodicBillLine)
        Implements IPeriodicBill, ICloneAsNew
#Region " Properties "

#Region " Data "

        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As System.Collections.Generic.List(Of Enumerations.TransactionType)
            Get
                ' A new empty list is returned on every call, so no transaction type is accepted
                ' as a source document for a periodic bill.
                Return New List(Of TransactionType)
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType As e.TransactionType
            Get
                Return e.TransactionType.PeriodicBill
            End Get
        End Property

        ''' <summary>
        ''' This property is private and only SequenceNo reads it; no public property wraps it, so
        ''' it is registered by name rather than by lambda.
        ''' </summary>
        Private Shared ReadOnly _SequenceIncrementCountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SequenceIncrementCount"))
        ''' <summary>
        ''' This is a plain field rather than a managed property. It stays 0 until DoProcess sets it
        ''' on a child bill, and ProduceDocumentTransactionId reports its value.
        ''' </summary>
        Private GeneratedTransactionId As Integer
        ''' <summary>
        ''' Selects the document each run raises. ValidateBasedOnLicensing and the invoice and
        ''' delivery customer rules depend on it.
        ''' </summary>
        Public Shared ReadOnly _CreateAsOrderProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.CreateAsOrder)

        Public Property CreateAsOrder As Boolean Implements IPeriodicBill.CreateAsOrder
            Get
                Return Me.GetProperty(_CreateAsOrderProperty)
            End Get
            Set(value As Boolean)
                ' With SuppressException, a write by a user without write access is silently
                ' ignored instead of raising a security exception. IsFixedPrice below behaves the
                ' same way.
                Me.SetProperty(_CreateAsOrderProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        Public Shared ReadOnly _IsFixedPriceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.IsFixedPrice)

        Public Property IsFixedPrice As Boolean Implements IPeriodicBill.IsFixedPrice
            Get
                Return Me.GetProperty(_IsFixedPriceProperty)
            End Get
            Set(value As Boolean)
                Me.SetProperty(_IsFixedPriceProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
            End Set
        End Property

        ''' <summary>
        ''' The value is only checked against StartDate when ExpiryMethod is ExpiryDate. OnCreate
        ''' and OnFetch default it to the system date plus one year.
        ''' </summary>
        Public Shared ReadOnly _ExpiryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.ExpiryDate)

        Public Property ExpiryDate As Date Implements IPeriodicBill.ExpiryDate
            Get
                Return Me.GetProperty(_ExpiryDateProperty)
            End Get
            Set(value As Date)
                Me.SetProperty(_ExpiryDateProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _ExpiryMethodProperty As PropertyInfo(Of ExpiryMethod) = RegisterProperty(Of ExpiryMethod)(Function(p) p.ExpiryMethod)

        Public Property ExpiryMethod As ExpiryMethod Implements IPeriodicBill.ExpiryMethod
            Get
                Return Me.GetProperty(_ExpiryMethodProperty)
            End Get
            Set(value As ExpiryMethod)
                Me.SetProperty(_ExpiryMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' For new bills this value is recalculated from the schedule in PropertyHasChanged.
        ''' OnFetch and Child_Fetch also use it as the transaction date.
        ''' </summary>
        Public Shared ReadOnly _NextDueOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.NextDueOn)

        Public Property NextDueOn As DateTime Implements IPeriodicBill.NextDueOn
            Get
                Return GetProperty(_NextDueOnProperty)
            End Get
            Set(value As DateTime)
                Me.SetProperty(_NextDueOnProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _OccurencesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Occurenences)

        ''' <summary>
        ''' The Range attribute limits the occurrence count to between 0 and 100000 inclusive.
        ''' </summary>
        <Range(0, 100000)> _
        Public Property Occurenences As Integer Implements IPeriodicBill.Occurenences
            Get
                Return GetProperty(_OccurencesProperty)
            End Get
            Set(value As Integer)
                Me.SetProperty(_OccurencesProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _RemainingOccurenecesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.RemainingOccureneces)

        Public Property RemainingOccureneces As Integer Implements IPeriodicBill.RemainingOccureneces
            Get
                Return Me.GetProperty(_RemainingOccurenecesProperty)
            End Get
            Set(value As Integer)
                Me.SetProperty(_RemainingOccurenecesProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.StartDate)

        Public Property StartDate As Date Implements IPeriodicBill.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                Me.SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _ScheduleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Schedule)

        Public Property Schedule As Integer Implements IPeriodicBill.Schedule
            Get
                Return Me.GetProperty(_ScheduleProperty)
            End Get
            Set(value As Integer)
                Me.SetProperty(_ScheduleProperty, value)
            End Set
        End Property

        Public Shared ReadOnly _OverrideAutomaticNumberingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.OverrideAutomaticNumbering)

        ''' <summary>
        ''' This property is read-only and private. Only Child_Fetch loads it, from the caller's
        ''' argument, and DoProcess forwards it to CreateOrder or CreateInvoice.
        ''' </summary>
        Private ReadOnly Property OverrideAutomaticNumbering As Boolean
            Get
                Return Me.GetProperty(_OverrideAutomaticNumberingProperty)
            End Get
        End Property
#End Region

#Region " Calculated "

        Public Overrides ReadOnly Property UseForeignExchange() As Boolean
            Get
                'Periodic bills do not support foreign exchange
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A template reports sequence 0. A child fetched for processing reports its stored
        ''' sequence increment count.
        ''' </summary>
        Public Overrides ReadOnly Property SequenceNo() As Integer
            Get
                If Me.IsChild Then
                    Return GetProperty(_SequenceIncrementCountProperty)
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property UseAutomaticNumbering() As Boolean
            Get
                ' The key "TransactionalPeriodicBill" decides whether OnCreate shows placeholder
                ' number text and whether OnFetch marks the bill as automatic.
                Return TransactionAutoNumber.UseAutoGenerator("TransactionalPeriodicBill")
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowWriteAfterProcess() As Boolean
            Get
                ' Returning True lets the base class accept writes after the bill has been
                ' processed.
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsProcessable() As Boolean
            Get
                ' Only child instances can be processed. A template loaded directly always reports
                ' False, whatever the base would say.
                If Me.IsChild Then
                    Return MyBase.IsProcessable
                Else
                    Return False
                End If
            End Get
        End Property

        Protected Overrides Function GetBatchNo() As Integer
            ' Like SequenceNo and IsProcessable, only a child gets a real batch number; a template
            ' gets 0.
            If Me.IsChild Then
                Return MyBase.GetBatchNo()
            Else
                Return 0
            End If
        End Function

#Region " Validation "

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                'Dont do anything on save so that it can be processed.
                'If you override anything it should call the base. 
                If Me.IsChild Then
                    ' A child relies on the base check alone. A template must also have no
                    ' error-level broken rules and a valid line list.
                    Return MyBase.IsValid
                Else
                    Return MyBase.IsValid AndAlso _
                       Me.BrokenRulesCollection.ErrorCount = 0 AndAlso _
                       Me.Lines.IsValid
                End If
            End Get
        End Property

#End Region

#Region " Processing "

        Protected Overrides ReadOnly Property ProduceDocumentTransactionId() As Integer
            Get
                'A template produces nothing; a processed child bill the order or invoice it raised.
                Return GeneratedTransactionId
            End Get
        End Property

        Protected Overrides ReadOnly Property ProduceDocumentTransactionType() As TransactionType
            Get
                'The kind of document a processed child bill raises.
                If CreateAsOrder Then
                    Return e.TransactionType.SalesOrder
                Else
                    Return e.TransactionType.SalesInvoice
                End If
            End Get
        End Property

#End Region

#End Region

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' If a list adds or removes items then dts need to be recalculated
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' The base handling runs first. Only changes raised by the line list itself are then
            ' re-announced as a Lines change, so rules attached to Lines run again when lines are
            ' added or removed.
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is PeriodicBillLineList Then
                Me.PropertyHasChanged(_LinesProperty.Name)
            End If
        End Sub

        Protected Overrides Function GetShortTransactionName() As String
            Return "Periodic Bill"
        End Function

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)

            Try
                ' Only the schedule and start date feed the next-due calculation; other properties
                ' pass straight to the base.
                If propertyName.Equals(_ScheduleProperty.Name) OrElse propertyName.Equals(_StartDateProperty.Name) Then
                    ' Stored bills keep their saved NextDueOn. Only a new bill with a schedule id
                    ' of 1 or more is recalculated.
                    If Me.IsNew AndAlso Schedule >= 1 Then
                        Dim args As New Dictionary(Of String, Object)
                        args.Add("@ScheduleId", Me.Schedule)
                        args.Add("@LastDate", StartDate)
                        ' The third argument to the database function is always True here.
                        args.Add("@CheckChargeImmediate", True)

                        ' The database function cm.getNextScheduleDate works out the first due
                        ' date after StartDate for the chosen schedule.
                        Dim nextDue As DateTime = ScalarCommand.Execute(Of DateTime)("SELECT [cm].[getNextScheduleDate](@ScheduleId,@LastDate,@CheckChargeImmediate)", args)
                        ' LoadProperty sets the value without raising another change notification,
                        ' so this method does not call itself again. The NextDueOn rule still
                        ' reruns through its dependency on StartDate.
                        Me.LoadProperty(_NextDueOnProperty, nextDue)
                    End If
                End If
            Catch dpe As DataPortalException
            End Try

            ' The base notification runs after the recalculation, so rules triggered by it see the
            ' new NextDueOn. It also runs when the lookup threw a DataPortalException, in which
            ' case NextDueOn keeps its previous value.
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        Protected Overrides Sub DoProcess()
            ' The base processing runs before the document is raised.
            MyBase.DoProcess()
            ' Only a child bill, fetched for a processing run, raises its order or invoice.
            If Me.IsChild Then
                ' The If operator evaluates only the chosen branch, so exactly one of CreateOrder
                ' or CreateInvoice runs. The bill itself and the numbering override are passed in.
                GeneratedTransactionId = If(CreateAsOrder, SalesOrder.CreateOrder(Me, OverrideAutomaticNumbering), SalesInvoice.CreateInvoice(Me, OverrideAutomaticNumbering))
            End If
        End Sub

#End Region

#Region " Save "

        Public Overrides Function Save() As PeriodicBill
            Try

                'suspend line list changed events so that Stock doesn't get obtained twice (due to the list being changed events being fired in ChildChanged)
                CType(Me.Lines, PeriodicBillLineList).RaiseListChangedEvents = False

                'checkrules.
                'this is done in DataPortal_Update also, but it is done here so that the suspension of raising lists changed events can be handled
                'before the rules are actually checked
                Me.CheckRules(ValidationRuleState.OnUpdate)

            Finally
                ' The Finally block turns list events back on even when CheckRules throws, so the
                ' lines never stay silenced after a failed save attempt.
                CType(Me.Lines, PeriodicBillLineList).RaiseListChangedEvents = True
            End Try

            'proceed with save logic
            Return MyBase.Save()
        End Function

#End Region

#Region " Valid and Business Rules "

        Protected Overrides Sub AddBusinessRules()
            ' The base transaction rules are registered first, and the periodic-bill rules below
            ' add to them.
            MyBase.AddBusinessRules()

            ' Transaction numbers are checked for duplicates against PeriodicBillNumber in the
            ' dr.PeriodicBill table, with PeriodicBillId excluding the bill's own row.
            ValidationRules.AddRule(Of PeriodicBill, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[dr].[PeriodicBill]", "PeriodicBillNumber", "PeriodicBillId", Nothing))
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf NextDueCannotBeBeforeStartDate, _NextDueOnProperty)
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf ExpiryDateCannotBeBeforeStartDate, _ExpiryDateProperty)
            ' Attached to CreateAsOrder, so choosing the order mode is re-checked every time the
            ' flag changes and whenever the rules run on save.
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf ValidateBasedOnLicensing, _CreateAsOrderProperty)
            ' The priority 0 argument also appears on the invoice and delivery customer rules
            ' below.
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf CustomerUpdated, _OrderCustomerProperty, 0)

            ' These two rules also rerun when CreateAsOrder changes, through the dependent
            ' properties registered further down.
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf InvoiceCustomerRequired, _InvoiceCustomerProperty, 0)
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf DeliveryCustomerRequired, _DeliveryCustomerProperty, 0)

            '########### DO NOT FOLLOW THIS AS A STANDARD FOR VALIDATION RULES
            '########### HOWEVER THIS IS IN PLACE UNTIL WE DETERMINE WHAT THE BEST WAY TO SUBMIT AN ENTIRE TRANSACTION
            '########### TO THE SERVER AND / OR CREATE MULTIPLE TRANSACTIONS AT ONE TIME
            ValidationRules.AddRule(Of PeriodicBill)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

            ' These three common rules validate the project, the customer analysis code and the
            ' sales representative against their lookups.
            ValidationRules.AddRule(AddressOf CommonRules.ValidProject, _ProjectProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidCustomerAnalysisCode, _AnalysisCodeProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSalesRepresentative, _SalesRepresentativeProperty)



            'add dependent properties
            ValidationRules.AddDependentProperty(_CreateAsOrderProperty, _InvoiceCustomerProperty)
            ValidationRules.AddDependentProperty(_CreateAsOrderProperty, _DeliveryCustomerProperty)


            ' Changing StartDate re-checks the NextDueOn and ExpiryDate rules, since both compare
            ' against it.
            ValidationRules.AddDependentProperty(_StartDateProperty, _NextDueOnProperty)
            ValidationRules.AddDependentProperty(_StartDateProperty, _ExpiryDateProperty)

        End Sub

        ''' <summary>
        ''' This rule only acts during interactive edits of a new bill, and it never reports a
        ''' broken rule. Turning IsAutomatic on shows the placeholder number text. Turning it off
        ''' clears that placeholder so the user must enter a number, while a number the user typed
        ''' is kept. The number's own rules, such as the duplicate check, are then re-run.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.None Then Return True

            If target.IsNew Then
                If target.IsAutomatic Then
                    target.LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                Else
                    If target.TransactionNumber.Equals(TransactionAutoNumber.GetDefaultText()) Then
                        target.LoadProperty(_TransactionNumberProperty, String.Empty)
                    End If
                End If

                target.CheckRules(ValidationRuleState.PropertyHasChanged, _TransactionNumberProperty)
            End If

            Return True
        End Function

        ''' <summary>
        ''' An order-mode bill breaks this rule when the license has no sales orders module. An
        ''' invoice-mode bill always passes.
        ''' </summary>
        Private Shared Function ValidateBasedOnLicensing(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean
            If target.CreateAsOrder Then
                If Not LicenseRights.ModuleRights.HasSalesOrders() Then
                    e.Description = "Cannot save or process periodic bill as there is no licensing for sales orders."
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Equal dates pass. For example, a start date of the 10th with a next due date of the 9th
        ''' breaks the rule.
        ''' </summary>
        Private Shared Function NextDueCannotBeBeforeStartDate(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean
            If target.NextDueOn < target.StartDate Then
                e.Description = "Next due on cannot be before start date"
                Return False
            End If
            Return True
        End Function

        Private Shared Function ExpiryDateCannotBeBeforeStartDate(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean
            ' With any expiry method other than ExpiryDate, the expiry date is ignored.
            If target.ExpiryMethod = ExpiryMethod.ExpiryDate Then
                If target.ExpiryDate < target.StartDate Then
                    e.Description = "Expiry date cannot be before or the same as the start date"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' This rule acts only during interactive edits, on RuleState None, and it never reports a
        ''' broken rule. Its job is to default the invoice and delivery customers whenever the order
        ''' customer changes.
        ''' </summary>
        Private Shared Function CustomerUpdated(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean

            If target.RuleState = ValidationRuleState.None Then
                ' For example, order customer 120 with head office 45 gets invoice customer 45 and
                ' delivery customer 120.
                If target.OrderCustomerDetails.HeadOffice <> 0 Then
                    'if the order customer has a head office, make that the default invoice customer

                    'if the head office is not used and a branch account is used for deliveryaddress / shipping instructions, make sure
                    'that the shipping details and branch account are set from head office

                    'Use a temp variable to cache current value so that dependent rules
                    'operate against the proposed modification
                    Dim headOffice As Integer = target.OrderCustomer
                    ' Both customers are loaded before either rule is checked, so each rule sees
                    ' the other's new value.
                    target.LoadProperty(_InvoiceCustomerProperty, target.OrderCustomerDetails.HeadOffice)
                    target.LoadProperty(_DeliveryCustomerProperty, headOffice)

                    target.CheckRules(_InvoiceCustomerProperty)
                    target.CheckRules(_DeliveryCustomerProperty)
                    ' The delivery instructions are copied after the delivery customer is loaded
                    ' and checked.
                    target.LoadProperty(_InstructionsProperty, target.DeliveryCustomerDetails.DeliveryInstructions)
                Else
                    'load deliver and invoice customer with defaults
                    'if branch account is there and required for delivery, nominate invoice customer as used as default
                    target.LoadProperty(_DeliveryCustomerProperty, If(target.OrderCustomerDetails.DeliveryAccountRequired OrElse target.OrderCustomerDetails.BranchAccounts.Any, 0, target.OrderCustomer))
                    target.LoadProperty(_InvoiceCustomerProperty, If(target.OrderCustomerDetails.InvoiceAccountRequired, 0, target.OrderCustomer))

                    'running these checked rules ensure that the saving and process of the customer is triggered when leaving
                    'the control in winforms. In web, this will be defaulted to the original value which will be in the collection list
                    target.CheckRules(_DeliveryCustomerProperty)
                    target.CheckRules(_InvoiceCustomerProperty)
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' In invoice mode the invoice customer must be non-zero and its details valid. In order
        ''' mode this rule always passes.
        ''' </summary>
        Private Shared Function InvoiceCustomerRequired(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.CreateAsOrder Then

                If target.InvoiceCustomer = 0 OrElse Not target.InvoiceCustomerDetails.IsValid Then
                    e.Description = "Invoice customer must be nominated when not creating an order"
                    Return False
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' This rule mirrors InvoiceCustomerRequired for the delivery customer, and it too applies
        ''' only outside order mode.
        ''' </summary>
        Private Shared Function DeliveryCustomerRequired(target As PeriodicBill, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.CreateAsOrder Then

                If target.DeliveryCustomer = 0 OrElse Not target.DeliveryCustomerDetails.IsValid Then
                    e.Description = "Delivery customer must be nominated when not creating an order"
                    Return False
                End If

            End If

            Return True
        End Function


#End Region

#Region " Factory Methods "

#Region " Object Creation "

        ''' <summary>
        ''' The constructor is private, so instances come only from the factory methods and the data
        ''' portal. No document has been generated yet.
        ''' </summary>
        Private Sub New()
            GeneratedTransactionId = 0
        End Sub

        ''' <summary>
        ''' DataPortal.FetchChild creates the bill as a CSLA child and calls Child_Fetch with the
        ''' same two arguments. That child status is what lets the bill be processed and raise
        ''' documents.
        ''' </summary>
        Friend Shared Shadows Function GetObject(edr As ExtendedSafeDataReader, OverrideAutomaticNumbering As Boolean) As PeriodicBill
            Return DataPortal.FetchChild(Of PeriodicBill)(edr, OverrideAutomaticNumbering)
        End Function

        Public Shared Shadows Function GetObject(sourceObject As ITransaction, transactionNumber As String) As PeriodicBill
            ' The number is passed as a parameter, and a missing row yields a Nothing id.
            Dim id? As Integer = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @TransactionNumber", "PeriodicBillId", "[dr].[PeriodicBill]", "PeriodicBillNumber"), "@TransactionNumber", transactionNumber)

            If id.HasValue Then
                Return CalvefenTransactionBase(Of PeriodicBill, PeriodicBillLineList, PeriodicBillLine).GetObject(sourceObject, id.Value)
            Else
                ' An unknown number raises DoesNotExistException instead of returning Nothing.
                Throw New DoesNotExistException(GetType(PeriodicBill))
            End If
        End Function

        Shared Shadows Function FetchAndClone(sourceObject As ITransaction, transactionId As Integer, customerId As Integer) As PeriodicBill
            ' The stored bill is loaded first, so the clone starts from its saved values and
            ' lines.
            Dim pb As PeriodicBill = CalvefenTransactionBase(Of PeriodicBill, PeriodicBillLineList, PeriodicBillLine).GetObject(sourceObject, transactionId)
            ' LoadProperty does not fire rules, so CustomerUpdated does not run. The invoice and
            ' delivery customers therefore stay as they were on the source bill.
            pb.LoadProperty(_OrderCustomerProperty, customerId)
            ' The returned object is a new, unsaved copy, and the fetched bill is discarded.
            Return ObjectCloner.CloneAsNew(Of PeriodicBill)(pb)
        End Function

        Protected Overrides Sub OnCreate()
            ' New bills start with an empty line list, schedule 0 (which skips the next-due
            ' lookup), start and next-due dates at the system date, and expiry set to the system
            ' date plus one year with method Never.
            LoadProperty(_LinesProperty, PeriodicBillLineList.NewList())
            'Fields should have default values set in OnCreate.
            LoadProperty(_ScheduleProperty, 0)
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_NextDueOnProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ExpiryDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(1))
            LoadProperty(_ExpiryMethodProperty, e.ExpiryMethod.Never)
            LoadProperty(_IsFixedPriceProperty, False)

            ' When automatic numbering is on, the number shows placeholder text and IsAutomatic is
            ' set. IsAutomaticUpdated swaps that placeholder out if the user turns automatic
            ' numbering off.
            If UseAutomaticNumbering Then
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                LoadProperty(_IsAutomaticProperty, True)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' These parameters are added to the base save parameters. Their names must match the merge
        ''' procedure, and ExpiryMethod is passed as its enum value.
        ''' </summary>
        Protected Overrides Sub AddMergeParameters(parameters As SqlParameterCollection)
            With parameters
                .AddWithValue("@StartDate", StartDate)
                .AddWithValue("@NextDueOn", NextDueOn)
                .AddWithValue("@ScheduleId", Schedule)
                .AddWithValue("@ExpiryMethodId", ExpiryMethod)
                .AddWithValue("@ExpiryDate", ExpiryDate)
                .AddWithValue("@Occurences", Occurenences)
                .AddWithValue("@RemainingOccurenes", RemainingOccureneces)
                .AddWithValue("@CreateAsOrder", CreateAsOrder)
                .AddWithValue("@IsFixedPrice", IsFixedPrice)
            End With
        End Sub

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' OnFetch opens its own Platform connection, reads the header from the first result set
        ''' and the lines from the second, and throws DoesNotExistException when no header row comes
        ''' back.
        ''' </summary>
        Protected Overrides Sub OnFetch(Id As Integer)
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    'set as stored procedure
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[getPeriodicBill]"

                    'add arguments
                    cm.Parameters.AddWithValue("@PeriodicBillId", Id)

                    'execute command
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        'if at least 1 row, then set all properties
                        If edr.Read = False Then Throw New DoesNotExistException(GetType(PeriodicBill))

                        'set all properties
                        LoadProperty(_IdProperty, edr.GetInteger("PeriodicBillId"))
                        LoadProperty(_TransactionNumberProperty, edr.GetString("PeriodicBillNumber"))
                        ' IsAutomatic comes from the current numbering setting, not from the
                        ' stored number.
                        If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                        LoadProperty(_OrderCustomerProperty, edr.GetInteger("OrderCustomerId"))
                        LoadProperty(_DeliveryCustomerProperty, edr.GetInteger("DeliveryCustomerId"))
                        LoadProperty(_InvoiceCustomerProperty, edr.GetInteger("InvoiceCustomerId"))
                        ' The exchange rate is fixed at 1, in line with UseForeignExchange
                        ' returning False.
                        LoadProperty(_ExchangeRateProperty, Decimal.One)
                        LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
                        ' The transaction date is taken from NextDueOn, the date the next
                        ' generated document will carry.
                        LoadProperty(_TransactionDateProperty, edr.GetDateTime("NextDueOn"))
                        LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
                        LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
                        LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
                        LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
                        LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))

                        LoadProperty(_NotesProperty, edr.GetString("Notes"))
                        LoadProperty(_DeliveryAddressIdProperty, edr.GetInteger("DeliveryAddressId"))
                        LoadProperty(_InstructionsProperty, edr.GetString("DeliveryInstructions"))

                        LoadProperty(_StartDateProperty, edr.GetDateTime("StartDate"))
                        LoadProperty(_ScheduleProperty, edr.GetInteger("ScheduleId"))
                        LoadProperty(_OccurencesProperty, edr.GetInteger("Occurrences"))
                        LoadProperty(_RemainingOccurenecesProperty, edr.GetInteger("RemainingOccurrences"))
                        LoadProperty(_ExpiryMethodProperty, edr.GetEnum(Of ExpiryMethod)("ExpiryMethodId"))
                        LoadProperty(_CreateAsOrderProperty, edr.GetBoolean("CreateAsOrder"))
                        LoadProperty(_IsFixedPriceProperty, edr.GetBoolean("IsFixedPrice"))
                        ' NextDueOn and DeliveryDate are only overwritten when the column holds a
                        ' value.
                        If Not edr.IsDBNull("NextDueOn") Then
                            LoadProperty(_NextDueOnProperty, edr.GetDateTime("NextDueOn"))
                            LoadProperty(_DeliveryDateProperty, edr.GetDateTime("NextDueOn"))
                        End If
                        ' A null expiry falls back to the system date plus one year, the same
                        ' default OnCreate uses.
                        If Not edr.IsDBNull("ExpiryDate") Then
                            LoadProperty(_ExpiryDateProperty, edr.GetDateTime("ExpiryDate"))
                        Else
                            LoadProperty(_ExpiryDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(1))
                        End If

                        ' The stored TaxInclusive flag is mapped onto the inclusive or exclusive
                        ' price entry mode.
                        If edr.GetBoolean("TaxInclusive") Then
                            LoadProperty(_PriceEntryModeProperty, e.TransactionPriceMode.Inclusive)
                        Else
                            LoadProperty(_PriceEntryModeProperty, e.TransactionPriceMode.Exclusive)
                        End If

                        ' The address display text is taken from the list entry whose id matches.
                        ' If none matches, DeliveryAddress is left unchanged.
                        For Each info In Me.DeliveryAddressList
                            If info.Id = Me.DeliveryAddressId Then
                                LoadProperty(_DeliveryAddressProperty, info.ToString())
                            End If
                        Next


                        ' The audit fields are read straight into backing fields rather than
                        ' through LoadProperty.
                        _CreatedBy = edr.GetString("CreatedBy")
                        _CreationDateTime = edr.GetDateTime("CreatedOn")
                        _LastModifiedBy = edr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = edr.GetDateTime("LastModifiedOn")

                        'move to lines
                        edr.NextResult()

                        'retrieve collection
                        LoadProperty(_LinesProperty, PeriodicBillLineList.GetList(edr, CurrencyDetails))

                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Delete Self "

        Protected Overrides Sub OnDelete(Id As Integer)
            ' Deletion uses its own Platform connection, and the application log entry is written
            ' before the delete procedure runs.
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(Id, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)

                Using cm As SqlCommand = cn.Connection.CreateCommand
                    'set as stored procedure
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[deletePeriodicBill]"

                    'add arguments
                    cm.Parameters.AddWithValue("@PeriodicBillId", Id)

                    'execute command
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Child Retrieval "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, OverrideAutomaticNumbering As Boolean)
            ' The id is read from the reader's current row, which the caller has already
            ' positioned. The full load then runs through OnFetch on a separate connection.
            Me.OnFetch(edr.GetInteger("PeriodicBillId"))

            ' The transaction date is set from NextDueOn, so a raised document is dated on the due
            ' date that triggered it.
            LoadProperty(_TransactionDateProperty, NextDueOn)
            ' The caller's numbering override is stored here for DoProcess to pass on.
            LoadProperty(_OverrideAutomaticNumberingProperty, OverrideAutomaticNumbering)
            ' The fetch-time rules are run on the bill and then on its lines, so a child reflects
            ' current validity before processing.
            CheckRules(ValidationRuleState.OnFetch)
            CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
        End Sub

#End Region

#End Region

#End Region

#Region " Implements "

        Protected Overrides Sub CloneAsNew()
            ' The start and next-due dates reset to the system date. The Schedule change then
            ' reruns the next-due lookup, which only applies when the copy is already new and has
            ' a schedule of 1 or more.
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_NextDueOnProperty, UserDefaultManager.GetManager.CM.SystemDate)
            PropertyHasChanged(_ScheduleProperty.Name)
            MyBase.CloneAsNew()
        End Sub

#End Region

    End Class

End Namespace
