Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Permissions
Imports System.Security.Principal
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Validation
Imports System.Reflection.MethodBase
Imports Csla
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Inventory
<Serializable()>
Partial Public Class StandardCostWizard
	Inherits CalvefenBusinessBase(Of StandardCostWizard)
	Implements ITransaction
    Implements ILockableObject

#Region " Properties "

	Public Overrides ReadOnly Property Id() As Integer
		Get
            Return 0
		End Get
	End Property

	Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
	''' <summary>
	''' Filter by Group
	''' </summary>
	Public Property [Group] As String
		Get
			Return GetProperty(_GroupProperty)
		End Get
		Set(value As String)
			SetProperty(_GroupProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
	''' <summary>
	''' Filter by Sort Code
	''' </summary>
	Public Property [SortCode] As String
		Get
			Return GetProperty(_SortCodeProperty)
		End Get
		Set(value As String)
			SetProperty(_SortCodeProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
	''' <summary>
	''' Fiter by Active Products
	''' </summary>
	Public Property [IncludeInactive] As Boolean
		Get
			Return GetProperty(_IncludeInactiveProperty)
		End Get
		Set(value As Boolean)
			SetProperty(_IncludeInactiveProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _IncludeNonDiminishingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeNonDiminishing)
	''' <summary>
	''' Include Non Diminishing Stock
	''' </summary>
	Public Property IncludeNonDiminishing As Boolean
		Get
			Return GetProperty(_IncludeNonDiminishingProperty)
		End Get
		Set(value As Boolean)
			SetProperty(_IncludeNonDiminishingProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of StandardCostWizardProductList) = RegisterProperty(Of StandardCostWizardProductList)(Function(c) c.Products)
	''' <summary>
	''' list of products
	''' </summary>
	Public ReadOnly Property [Products] As StandardCostWizardProductList
		Get
			If Not FieldManager.FieldExists(_ProductsProperty) OrElse ReadProperty(_ProductsProperty) Is Nothing Then
				LoadProperty(_ProductsProperty, StandardCostWizardProductList.GetList(Group, SortCode, IncludeInactive, IncludeNonDiminishing))
			End If
			Return GetProperty(_ProductsProperty)
		End Get
	End Property

	Private Shared ReadOnly _BatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNo)
	''' <summary>
	''' Unique numerical identifier for Batch
	''' </summary>
	Public ReadOnly Property [BatchNo] As Integer
		Get
			Return GetProperty(_BatchNoProperty)
		End Get
	End Property

	''' <summary>
	''' Sequence Id of the Adjustment.
	''' </summary>
	Public ReadOnly Property [SequenceNo] As Integer
		Get
			Return 1
		End Get
	End Property

	Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
	''' <summary>
	''' Gets or sets the Transaction Date
	''' </summary>
	<Required()>
	Public Property [TransactionDate] As Date
		Get
			Return GetProperty(_TransactionDateProperty)
		End Get
		Set(value As Date)
			SetProperty(_TransactionDateProperty, value)
		End Set
	End Property

	Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
	<Required()>
    <StringLength(25)>
	Public Property [Reference] As String
		Get
			Return GetProperty(_ReferenceProperty)
		End Get
		Set(value As String)
			SetProperty(_ReferenceProperty, value)
		End Set
	End Property

    Private Shared ReadOnly _IsProcessedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsProcessed)

    Private _outstandingDeliveryAdjustments As New DataTable
    Private _CanImportTransactions As Boolean = False
    Private _CanImportTransaction As Boolean = False
#End Region

#Region " Methods "

	''' <summary>
	''' Returns an empty table with the Code, New and Include columns that ImportTransactionLines
	''' reads, so callers can build an import sheet from it; only the column names and types are
	''' defined here, and no rows are added.
	''' </summary>
	Public Function ImportLinesLayout() As DataTable
		Dim dt As New DataTable
		dt.Columns.Add("Code", GetType(String))
		dt.Columns.Add("New", GetType(Decimal))
		dt.Columns.Add("Include", GetType(Boolean))
		Return dt
	End Function

	''' <summary>
	''' Clearing the field to Nothing makes the next read of Products fetch the list again with the
	''' current Group, SortCode, IncludeInactive and IncludeNonDiminishing values. Changing those
	''' filters alone does not refresh a list that is already loaded.
	''' </summary>
	Public Sub ResetProductList()
		LoadProperty(_ProductsProperty, DirectCast(Nothing, StandardCostWizardProductList))
	End Sub

#End Region

#Region " ValidationRules "

    ''' <summary>
    ''' Reading Products here runs the lazy load in its getter, so checking validity fetches the
    ''' product list if it is not loaded yet. The wizard counts as valid only when both its own
    ''' rules and the list's rules pass.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            If Products IsNot Nothing Then
                Return MyBase.IsValid And Products.IsValid
            Else
                Return MyBase.IsValid
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only page 1 is gated. It passes when the broken rules include none for Reference and none
    ''' for TransactionDate; for example, one broken Reference rule gives a total of 1 + 0 = 1, so
    ''' the page cannot advance. Every other page number returns True.
    ''' </summary>
    Public Function CanMoveNext(PageNum As Integer) As Boolean
        Select Case PageNum
            Case 1
                Return GetAllBrokenRules.Where(Function(p) p.Property = _ReferenceProperty.Name).ToList.Count +
                GetAllBrokenRules.Where(Function(p) p.Property = _TransactionDateProperty.Name).ToList.Count = 0
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Moving back is allowed from every page number.
    ''' </summary>
    Public Function CanMovePrevious(PageNum As Integer) As Boolean
        Select Case PageNum
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' While ImportTransactionLines has switched off list change events, this skips both the
    ''' Products rule check and the base notification for every edited row. The import then runs
    ''' CheckRules(_ProductsProperty) once at the end instead.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        If Products.RaiseListChangedEvents Then
            If TypeOf e.ChildObject Is StandardCostWizardProductList OrElse TypeOf e.ChildObject Is StandardCostWizardProduct Then
                CheckRules(_ProductsProperty)
            End If
            MyBase.OnChildChanged(e)
        End If
    End Sub

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' Sends one product's id and new cost to a stored procedure as a one-row table parameter,
    ''' along with the currency decimal places and an optional location. It returns the sum of the
    ''' AdjustmentValue column over all rows that come back, or 0 when no rows come back.
    ''' AddGeneralLedgerPostings calls it once for each product, or for each product location, that
    ''' has stock.
    ''' </summary>
    Private Function UpdateOutstandingPurchaseDeliveries(ProductId As Integer, LocationId As System.Nullable(Of Integer)) As Decimal
        Dim t As Decimal = 0D

        Using ccm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ccm.Connection.CreateCommand
                With cmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "[cr].[updateOutstandingDeliveryStandardCost]"
                    Dim dt As New DataTable
                    dt.Columns.Add("ProductId", GetType(Int32))
                    dt.Columns.Add("NewCost", GetType(Decimal))
                    ' First throws if no product in Products has this id. Callers pass ids that
                    ' were taken from Products, so a match is expected.
                    Dim product As StandardCostWizardProduct = Products.First(Function(obj) obj.Id = ProductId)
                    dt.Rows.Add(New Object() {product.Id, product.NewCost})
                    .Parameters.AddWithValue("@ProductValues", dt)
                    .Parameters.AddWithValue("@CurrencyDecimals", UserDefaultManager.GetManager().CM.Currency.Decimals)
                    ' A missing location is sent as DBNull. The product-group posting path calls
                    ' with Nothing, and the per-location path passes the location id.
                    .Parameters.AddWithValue("@LocationId", IIf(LocationId.HasValue, LocationId, DBNull.Value))
                    .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(.ExecuteReader)
                        While dr.Read
                            t += dr.GetDecimal("AdjustmentValue")
                        End While
                    End Using
                End With
            End Using
        End Using
        Return t
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Both rules are attached to TransactionDate, so changing the date re-runs them. Together
        ' with Reference, they decide whether page 1 of the wizard can be left.
        ValidationRules.AddRule(Of StandardCostWizard)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
        ValidationRules.AddRule(Of StandardCostWizard)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
    End Sub

#End Region

#Region " Factory Methods "

	Private Sub New()

	End Sub

    ''' <summary>
    ''' The access check runs before the data portal is reached, so an unauthorised user gets a
    ''' SecurityException and no object is created.
    ''' </summary>
    Public Shared Function NewObject() As StandardCostWizard
		If Not CanAccess() Then
			Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(StandardCostWizard).Name))
		End If
		Return DataPortal.Create(Of StandardCostWizard)()
	End Function

	''' <summary>
	''' Group and SortCode start as "-2", and that value is passed unchanged to
	''' StandardCostWizardProductList.GetList on the first read of Products. The date starts at the
	''' company system date, and the rules run once so that page 1 shows its broken rules right
	''' away.
	''' </summary>
	Protected Overrides Sub DataPortal_Create()
		LoadProperty(_GroupProperty, "-2")
		LoadProperty(_SortCodeProperty, "-2")
		LoadProperty(_IncludeInactiveProperty, False)
		LoadProperty(_IncludeNonDiminishingProperty, False)
		LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
		LoadProperty(_IsProcessedProperty, False)
		CheckRules(ValidationRuleState.OnFetch)
	End Sub

    ''' <summary>
    ''' Writes the new standard cost of every ticked product in one call: product ids and costs go
    ''' as two lists in the same order.
    ''' </summary>
    Private Sub DoInsertUpdate()
        ' Only rows with Included set are written. If Products is Nothing, both table parameters
        ' are sent empty.
        Dim ticked = If(Products Is Nothing, New List(Of StandardCostWizardProduct), Products.Where(Function(p) p.Included).ToList)
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[updateStandardCost]"
                ' Ids and costs are both projected from the same ticked list, which keeps the two
                ' lists in step position by position.
                Extensions.AddTableParameter(cmd.Parameters, "@Products", ticked.Select(Function(p) p.Id).ToList)
                ' Costs are sent as invariant-culture strings, so the decimal separator is always
                ' "." whatever the user's regional settings are; for example, 12.5 is sent as
                ' "12.5".
                Extensions.AddTableParameter(cmd.Parameters, "@Costs", ticked.Select(Function(p) p.NewCost.ToString(Globalization.CultureInfo.InvariantCulture)).ToList)
                cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

	''' <summary>
	''' Insert and update share one body, and each runs inside a TransactionScope. If the stored
	''' procedure fails, the ambient transaction is not completed and is rolled back.
	''' </summary>
	<Transactional(TransactionalTypes.TransactionScope)>
	Protected Overrides Sub DataPortal_Insert()
		DoInsertUpdate()
	End Sub

	<Transactional(TransactionalTypes.TransactionScope)>
	Protected Overrides Sub DataPortal_Update()
		DoInsertUpdate()
	End Sub

#End Region

#Region " Transaction Implementation"

    Private Sub DoProcess() Implements ITransaction.DoProcess

    End Sub

    Private Sub DoAfterProcess() Implements ITransaction.DoAfterProcess

    End Sub

    Private Sub DoCheckRulesWithLocking() Implements ITransaction.DoCheckRulesWithLocking
        ' Nothing is numbered or locked here, so only the save rules are checked.
        CheckRules(ValidationRuleState.OnUpdate)
    End Sub

    ''' <summary>
    ''' The base currency is read from the user defaults manager on every call, and is not stored on
    ''' the object.
    ''' </summary>
    Public ReadOnly Property BaseCurrencyDetails As Common.CurrencyDetailInfo Implements ITransaction.BaseCurrencyDetails
        Get
            Return UserDefaultManager.GetManager.CM.Currency
        End Get
    End Property

    ''' <summary>
    ''' Id is always 0, so the processing engine sees 0 as the id of every wizard.
    ''' </summary>
    Private ReadOnly Property TransactionId As Integer Implements ITransaction.TransactionId
        Get
            Return Id
        End Get
    End Property

    Private ReadOnly Property TransactionReference As String Implements ITransaction.TransactionReference
        Get
            Return Reference
        End Get
    End Property

    ''' <summary>
    ''' Products is cast to ITransactionLine, so every product row must implement that interface or
    ''' the cast throws when this is enumerated.
    ''' </summary>
    Private ReadOnly Property TransactionLines As System.Collections.Generic.IEnumerable(Of ITransactionLine) Implements ITransaction.Lines
        Get
            Return Products.Cast(Of ITransactionLine).ToList
        End Get
    End Property

    Public ReadOnly Property [IsProcessed] As Boolean Implements Core.Transaction.ITransaction.IsProcessed
        Get
            Return ReadProperty(_IsProcessedProperty)
        End Get
    End Property

    ''' <summary>
    ''' Because IsProcessed is part of this test, the object returned by Process can never be
    ''' processed a second time.
    ''' </summary>
    Private ReadOnly Property IsProcessable As Boolean Implements IProcessable.IsProcessable
        Get
            Return IsValid AndAlso Not IsProcessed
        End Get
    End Property

    Private Function ProcessTransaction() As ITransaction Implements ITransaction.Process
        Return Process()
    End Function

    ''' <summary>
    ''' Both import capability flags return fields that are initialised to False and are not
    ''' assigned anywhere in this class.
    ''' </summary>
    Private ReadOnly Property CanImportTransaction As Boolean Implements ITransaction.CanImportTransaction
        Get
            Return _CanImportTransactions
        End Get
    End Property

    Private ReadOnly Property CanImportTransactionLines As Boolean Implements ITransaction.CanImportTransactionLines
        Get
            Return _CanImportTransaction
        End Get
    End Property

    ''' <summary>
    ''' Importing a whole transaction is not supported. Only line import through
    ''' ImportTransactionLines is implemented.
    ''' </summary>
    Private Sub ImportTransaction(transaction As DataSet) Implements ITransaction.ImportTransaction
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' Updates products from the import table by matching on product code. Each row that succeeds
    ''' is removed from the table, and each row that fails stays in the table with its message in
    ''' the Error column, so the caller gets back only the rows that need attention. Events are
    ''' suspended during the loop, and the Products rules are checked once at the end.
    ''' </summary>
    Private Sub ImportTransactionLines(transactionLines As DataTable) Implements ITransaction.ImportTransactionLines
        Dim raiseEvts As Boolean = Products.RaiseListChangedEvents
        Products.RaiseListChangedEvents = False
        Dim ErrorColumn As DataColumn = transactionLines.Columns("Error")
        If ErrorColumn Is Nothing Then
            ErrorColumn = New DataColumn("Error", GetType(String))
            transactionLines.Columns.Add(ErrorColumn)
        End If
        ' TransactionIndex is the table position of the row being read, and it moves forward only
        ' when a row is kept. For example, with rows A (good), B (bad) and C (good): A is at 0 and
        ' is removed; B is then at 0, fails, and the index becomes 1; C is at 1 and is removed.
        ' Only B remains.
        Dim TransactionIndex As Integer = 0
        Try
            Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(transactionLines.CreateDataReader)

                While dr.Read

                    Try
                        Dim ProductCode As String = dr.ParseString("Code")
                        Dim NewValue As Decimal = 0D
                        ' "New" is parsed with the current culture. A value that does not parse
                        ' stops the row before the code or Include value is looked at.
                        If Decimal.TryParse(dr.ParseString("New"), NewValue) Then
                            Dim Include As Boolean? = Nothing
                            ' If the Include column is absent or blank, the product's Included
                            ' flag is left unchanged, so an import can change costs without
                            ' changing which products are ticked.
                            If transactionLines.Columns.Contains("Include") AndAlso Not String.IsNullOrWhiteSpace(dr.ParseString("Include")) Then
                                Include = dr.ParseBoolean("Include")
                            End If
                            If Not String.IsNullOrEmpty(ProductCode) Then
                                ' Codes match without regard to case, using the invariant culture.
                                ' If codes repeat in Products, only the first match is updated. A
                                ' repeated code in the import means the later row's values replace
                                ' the earlier ones.
                                Dim product As StandardCostWizardProduct = Products.FirstOrDefault(Function(obj) obj.Code.Equals(ProductCode, StringComparison.InvariantCultureIgnoreCase))
                                If product IsNot Nothing Then
                                    product.NewCost = NewValue
                                    If Include.HasValue Then
                                        product.Included = Include.Value
                                    End If

                                Else
                                    Throw New System.Exception("Product Not found")
                                End If
                            Else
                                Throw New System.Exception("Code is missing")
                            End If
                        Else
                            Throw New System.Exception("New Value is not a decimal number")
                        End If
                        transactionLines.Rows.RemoveAt(TransactionIndex)
                    Catch ex As System.Exception
                        ' The exception message becomes the row's error text. Any failure while
                        ' parsing a row, including a bad Include value, is caught here, so one bad
                        ' row never stops the rows after it.
                        transactionLines.Rows.Item(TransactionIndex).Item(ErrorColumn) = String.Format("{0}", ex.Message)
                        TransactionIndex += 1
                    End Try
                End While
            End Using
        Finally
            ' This runs even if reading the table throws. The previous event setting is restored,
            ' and the Products rules are re-run once to cover every change made while events were
            ' off.
            Products.RaiseListChangedEvents = raiseEvts
            CheckRules(_ProductsProperty)
        End Try
    End Sub

    Private Function ImportTransactionLayout() As DataSet Implements ITransaction.ImportTransactionLayout
        Throw New NotSupportedException
    End Function

    Private Function ImportTransactionLinesLayout() As DataTable Implements ITransaction.ImportTransactionLinesLayout
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Checks access and processability, hands the wizard to the processing engine, and marks the
    ''' object the engine returns as processed. The processed flag is set on that returned object,
    ''' so callers should keep using it rather than the original instance.
    ''' </summary>
    Public Function Process() As StandardCostWizard

        If Not CanAccess() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Process", GetType(StandardCostWizard).Name))
        End If
        If Not IsProcessable Then
            Throw New Core.Exception.ProcessedException(Me.GetType().Name, _LastModifiedBy)
        End If

        Dim retVal As StandardCostWizard = DirectCast(Core.Transaction.ProcessingEngine.Execute(Me), StandardCostWizard)
        retVal.LoadProperty(_IsProcessedProperty, True)
        Return retVal
    End Function

    Private ReadOnly Property BatchNumber As Integer Implements ITransaction.BatchNo
        Get
            Return BatchNo
        End Get
    End Property

    Private ReadOnly Property TransactionSequenceNumber As Integer Implements ITransaction.SequenceNo
        Get
            Return SequenceNo
        End Get
    End Property

    ''' <summary>
    ''' A batch number is fetched from the database only while BatchNo is 0. Later calls return the
    ''' same number, so one processing run uses one batch.
    ''' </summary>
    Private Function GetBatchNumber() As Integer Implements ITransaction.GetBatchNo
        If BatchNo = 0 Then
            LoadProperty(_BatchNoProperty, ScalarCommand.Execute(Of Integer)("EXEC [cm].[getNextBatchNo]"))
        End If
        Return BatchNo
    End Function

    Private ReadOnly Property TransactionDatesToCheck As System.Collections.Generic.IEnumerable(Of Date) Implements ITransaction.TransactionDatesToCheck
        Get
            Return New List(Of Date) From {TransactionDate}
        End Get
    End Property

    ''' <summary>
    ''' The user postings list is filled first and the auto postings are appended after it.
    ''' AddGeneralLedgerPostings only adds to the auto list, so in practice the result holds only
    ''' auto postings.
    ''' </summary>
    Private ReadOnly Property PostGLTransactionLines As System.Collections.Generic.IEnumerable(Of IPostGLTransactionLine) Implements ITransaction.GeneralLedgerPostings
        Get
            Dim Autoposting As New AutoPostingList
            Dim UserPosting As New List(Of IPostGLTransactionLine)
            AddGeneralLedgerPostings(Autoposting, UserPosting)
            Dim Postings As List(Of IPostGLTransactionLine) = UserPosting.ToList
            Postings.AddRange(Autoposting)
            Return Postings
        End Get
    End Property

    ''' <summary>
    ''' Create Journal Entries
    ''' </summary>
    Private Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
        ' Only ticked products that diminish stock produce postings. Products posted by group use
        ' the group's accounts and their total stock, and all other products get one set of
        ' postings for each location that holds stock. Stock of 0 produces no postings.
        For Each Product As StandardCostWizardProduct In Products.Where(Function(obj) obj.IsDiminishingStock AndAlso obj.Included)
            If Product.ProductDetails.PostingMethod = Core.Enumerations.InventoryPostByMethod.ProductGroup Then
                Dim Stockonhand As Decimal = Product.ProductDetails.GetStockOnHand()
                If Stockonhand <> 0D Then
                    ' The revaluation is stock times the cost change, rounded away from zero to
                    ' the currency's decimal places. For example, 10 units at 5.50 instead of 5.00
                    ' gives 5.00, and a lower new cost gives a negative value.
                    Dim Postingvalue As Decimal = Decimal.Round(Stockonhand * (Product.NewCost - Product.CurrentCost), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
                    Dim OutstandingPurchasedDeliveries As Decimal = Me.UpdateOutstandingPurchaseDeliveries(Product.Id, Nothing)
                    ' Continuing the example with 1.20 of outstanding deliveries: the cost of
                    ' inventory account gets 5.00 - 1.20 = 3.80 and the purchases accrual gets
                    ' 1.20, both in the third argument, while inventory control gets 5.00 in the
                    ' second argument. The two columns therefore each total 5.00.
                    AutoPostings.Add(GLPosting.NewObject(Product.ProductDetails.Group.CostOfInventoryControl.Id, 0D, Postingvalue - OutstandingPurchasedDeliveries, "AUTOPOSTING", Reference, "", TransactionDate, TransactionType, 0))
                    AutoPostings.Add(GLPosting.NewObject(Product.ProductDetails.Group.InventoryControl.Id, Postingvalue, 0D, "AUTOPOSTING", Reference, "", TransactionDate, TransactionType, 0))
                    AutoPostings.Add(GLPosting.NewObject(Product.ProductDetails.Group.PurchasesAccrualControl.Id, 0D, OutstandingPurchasedDeliveries, "AUTOPOSTING", Reference, "", TransactionDate, TransactionType, 0))
                End If
            Else
                For Each Location As ProductLocationDetailInfo In Product.ProductDetails.ProductLocations
                    Dim Stockonhand As Decimal = Location.GetStockOnHand(Product.Id)
                    If Stockonhand <> 0D Then
                        Dim Postingvalue As Decimal = Decimal.Round(Stockonhand * (Product.NewCost - Product.CurrentCost), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
                        Dim OutstandingPurchasedDeliveries As Decimal = Me.UpdateOutstandingPurchaseDeliveries(Product.Id, Location.Id)
                        ' Location accounts are read from the detail cache by location id, and the
                        ' same three-posting split as the group case is applied to them.
                        Dim _location As LocationDetailInfo = DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location.Id)
                        AutoPostings.Add(GLPosting.NewObject(_location.CostOfInventoryControl.Id, 0D, Postingvalue - OutstandingPurchasedDeliveries, "AUTOPOSTING", Reference, "", TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(_location.InventoryControl.Id, Postingvalue, 0D, "AUTOPOSTING", Reference, "", TransactionDate, TransactionType, 0))
                        AutoPostings.Add(GLPosting.NewObject(_location.PurchasesAccrualControl.Id, 0D, OutstandingPurchasedDeliveries, "AUTOPOSTING", Reference, "", TransactionDate, TransactionType, 0))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' This transaction creates no job, debtor, creditor, bank, fixed asset or service ledger
    ''' postings, so each of these properties returns Nothing.
    ''' </summary>
    Private ReadOnly Property PostJCTransactionLines As System.Collections.Generic.IEnumerable(Of IPostJCTransactionLine) Implements ITransaction.JobLedgerPostings
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property PostDRTransactionLines As System.Collections.Generic.IEnumerable(Of IPostDRTransactionLine) Implements ITransaction.DebtorLedgerPostings
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property PostCRTransactionLines As System.Collections.Generic.IEnumerable(Of IPostCRTransactionLine) Implements ITransaction.CreditorLedgerPostings
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property PostBKTransactionLines As System.Collections.Generic.IEnumerable(Of IPostBKTransactionLine) Implements ITransaction.BankPostings
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property PostFATransactionLines As System.Collections.Generic.IEnumerable(Of IPostFATransactionLine) Implements ITransaction.FixedAssetLedgerPostings
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable ReadOnly Property ServiceLedgerPostings() As IEnumerable(Of IPostSVTransactionLine) Implements ITransaction.ServiceLedgerPostings
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property AllowWriteAfterProcess As Boolean Implements ITransaction.AllowWriteAfterProcess
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property TransactionDefaultManager As Common.DefaultManager Implements ITransaction.Defaults
        Get
            Return Defaults
        End Get
    End Property

    Private ReadOnly Property TransactionType As Core.Enumerations.TransactionType Implements ITransaction.TransactionType
        Get
            ' Every wizard reports itself as a stock adjustment, and this type is also stamped on
            ' each GL posting it creates.
            Return Core.Enumerations.TransactionType.StockAdjustment
        End Get
    End Property

    Private ReadOnly Property AllowsTracking As Boolean Implements ITransaction.AllowsTracking
        Get
            Return False
        End Get
    End Property

    <ComponentModel.DefaultValue(False)> Private Property AutoGeneratedTransaction As Boolean Implements ITransaction.AutoGeneratedTransaction

    Private Sub ClearNewLines() Implements ITransaction.ClearNewLines

    End Sub

    Private Property IsAutomatic As Boolean Implements ITransaction.IsAutomatic
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Automatic numbering is off and TransactionNumber is a plain auto property that this class
    ''' never sets.
    ''' </summary>
    Private ReadOnly Property UseAutomaticNumbering As Boolean = False Implements ITransaction.UseAutomaticNumbering
    Private Property TransactionNumber As String Implements ITransaction.TransactionNumber

    Private ReadOnly Property TransactionRuleState As ValidationRuleState Implements ITransaction.RuleState
        Get
            Return RuleState
        End Get
    End Property

    ''' <summary>
    ''' These two members expose the protected CheckRules and LoadProperty methods through
    ''' ITransaction, so code that holds only the interface can run rules and load fields.
    ''' </summary>
    Private Sub CheckTransactionRules(state As ValidationRuleState, propertyInfo As Csla.Core.IPropertyInfo) Implements ITransaction.CheckRules
        CheckRules(state, propertyInfo)
    End Sub

    Private Sub LoadPropertyData(propertyInfo As Csla.Core.IPropertyInfo, newValue As Object) Implements ITransaction.LoadPropertyData
        LoadProperty(propertyInfo, newValue)
    End Sub

    ''' <summary>
    ''' No transaction type can be used to create a wizard, so this returns False for every input.
    ''' </summary>
    Public Function CanCreateTransactionFrom(transactionType As Core.Enumerations.TransactionType) As Boolean Implements ITransaction.CanCreateTransactionFrom
        Return False
    End Function

#End Region

#Region " ILockableBusinessBehaviour "

    Private ReadOnly Property LockableObjectDescription() As String Implements ILockableObject.Description
        Get
            Return "Standard Cost Wizard"
        End Get
    End Property

    ''' <summary>
    ''' Every instance reports the same description and an Id of 1, so these two values cannot tell
    ''' one wizard from another.
    ''' </summary>
    Private ReadOnly Property LockableObjectId() As Integer Implements ILockableObject.Id
        Get
            Return 1
        End Get
    End Property

#End Region

End Class
End Namespace
