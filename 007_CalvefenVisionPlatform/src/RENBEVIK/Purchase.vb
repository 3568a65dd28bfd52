' Builds one purchase invoice or purchase credit from a group of imported XML rows, turns each row
' into a general ledger cost line by its class letter, and posts the result as a creditors
' transaction when saved. Child_Create reads header fields from the group's first element and cost
' lines from every element. The business rules check the date and check the transaction number
' against sibling purchases in the parent PurchaseList and against stored records. OnInsertUpdate
' copies the header and lines into a new PurchaseInvoice or PurchaseCredit, processes it, and
' stores it as the import's LastProcessedTransaction. The next posting is then created from that
' transaction.
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace RENBEVIK

	''' <summary>
	''' Every property is read-only and is filled only through LoadProperty in Child_Create, so the
	''' data is fixed once the import builds it.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class Purchase
		Inherits CalvefenGeneralBusinessBase(Of Purchase)

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
		Public ReadOnly Property Description() As String
			Get
				Return GetProperty(_DescriptionProperty)
			End Get
		End Property

		Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
		<StringLength(25)> _
		Public ReadOnly Property Reference() As String
			Get
				Return GetProperty(_ReferenceProperty)
			End Get
		End Property

		Private Shared ReadOnly _StoreNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StoreNo)
		Public ReadOnly Property StoreNo() As String
			Get
				Return GetProperty(_StoreNoProperty)
			End Get
		End Property

		Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
		<StringLength(25)> _
		Public ReadOnly Property TransactionNumber() As String
			Get
				Return GetProperty(_TransactionNumberProperty)
			End Get
		End Property

		Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
		Public ReadOnly Property TransactionDate() As DateTime
			Get
				Return GetProperty(_TransactionDateProperty)
			End Get
		End Property

		Private Shared ReadOnly _IsCreditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsCredit)
		Public ReadOnly Property IsCredit() As Boolean
			Get
				Return GetProperty(_IsCreditProperty)
			End Get
		End Property

		Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.Supplier)
		Public ReadOnly Property Supplier() As SupplierDetailInfo
			Get
				Return GetProperty(_SupplierProperty)
			End Get
		End Property

		''' <summary>
		''' Returns an empty string when the supplier lookup gave Nothing, so callers can show a
		''' code without checking for null.
		''' </summary>
		Public ReadOnly Property SupplierCode() As String
			Get
				If Me.Supplier Is Nothing Then
					Return ""
				End If
				Return Me.Supplier.Code
			End Get
		End Property

		''' <summary>
		''' Uses ReadProperty rather than GetProperty, so reading the line list skips CSLA's
		''' per-property authorization check.
		''' </summary>
		Private Shared ReadOnly _LinesProperty As PropertyInfo(Of List(Of PurchaseLine)) = RegisterProperty(Of List(Of PurchaseLine))(Function(c) c.Lines)
		Public ReadOnly Property Lines() As List(Of PurchaseLine)
			Get
				Return ReadProperty(_LinesProperty)
			End Get
		End Property

		''' <summary>
		''' Reaches the owning TransactionImport through the PurchaseList. It is Nothing when this
		''' purchase does not sit in a PurchaseList.
		''' </summary>
		Private ReadOnly Property RootParent() As TransactionImport
			Get
				Dim list = TryCast(Me.Parent, PurchaseList)

				If list Is Nothing Then Return Nothing
				Return list.RootParent
			End Get
		End Property

		''' <summary>
		''' Gives the month name and four-digit year only when a broken rule is attached to the date
		''' property. Otherwise it returns an empty string.
		''' </summary>
		Public Function GetInvalidDate() As String
			If Me.BrokenRulesCollection.Any(Function(obj) obj.Property = _TransactionDateProperty.Name) Then
				Return String.Format("{0:MMMM} {1:yyyy}", TransactionDate, TransactionDate)
			End If
			Return ""
		End Function

		Public Function GetInvalidTransactionNumber() As String
			If Me.BrokenRulesCollection.Any(Function(obj) obj.Property = _TransactionNumberProperty.Name) Then
				Return TransactionNumber
			End If
			Return ""
		End Function

		''' <summary>
		''' Collects the distinct, non-empty invalid-account strings across all lines.
		''' GetInvalidAccount is called twice per line, once to filter and once to select.
		''' </summary>
		Public Function GetInvalidAccounts() As IEnumerable(Of String)
			Return Lines.Where(Function(obj) obj.GetInvalidAccount <> "").Select(Function(obj) obj.GetInvalidAccount).Distinct
		End Function

		Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
			Return Lines.Where(Function(obj) obj.GetInvalidTaxCode <> "").Select(Function(obj) obj.GetInvalidTaxCode).Distinct
		End Function
		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
			Return MyBase.CanWriteProperty(propertyName)
		End Function

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()
			' Both date rules and the number rule are keyed to their property, so GetInvalidDate
			' and GetInvalidTransactionNumber can find them by property name.
			ValidationRules.AddRule(Of Purchase)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
			ValidationRules.AddRule(Of Purchase)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
			ValidationRules.AddRule(Of Purchase)(AddressOf ValidTransactionNumber, _TransactionNumberProperty)
		End Sub

		''' <summary>
		''' Fails on the first of two checks: a duplicate among siblings in this import, then a
		''' duplicate already stored. The DirectCast throws if the parent is not a PurchaseList. For
		''' example, two groups with the same store, supplier and invoice number both build
		''' "MPINV-101-55-9001", so each is flagged against the other.
		''' </summary>
		Private Shared Function ValidTransactionNumber(ByVal target As Purchase, ByVal e As Csla.Validation.RuleArgs) As Boolean
			If target.Parent IsNot Nothing Then
				Dim parentList = DirectCast(target.Parent, PurchaseList)

				If parentList.Any(Function(obj) obj.TransactionNumber = target.TransactionNumber AndAlso Not obj.Equals(target)) Then
					e.Description = String.Format("A transaction with '{0}' ready to be imported in this import is duplicated", target.TransactionNumber)
					Return False
				End If
			End If

			Dim nda As Validation.CommonRules.NoDuplicatesAllowedArgs
			' Credits and invoices are checked against separate tables, so one number can exist
			' once as an invoice and once as a credit.
			If target.IsCredit Then
				nda = New Validation.CommonRules.NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cr].[PurchaseCredit]", "PurchaseCreditNumber", "PurchaseCreditId", Nothing)
			Else
				nda = New Validation.CommonRules.NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cr].[PurchaseInvoice]", "PurchaseInvoiceNumber", "PurchaseInvoiceId", Nothing)
			End If


			If Not Validation.CommonRules.NoDuplicatesAllowed(target, nda) Then
				e.Description = nda.Description
				Return False
			End If


			Return True
		End Function


#Region " Create "

		''' <summary>
		''' The grouping holds the XML rows of one transaction. DateFormat is the exact pattern
		''' expected in the inv_dt attribute.
		''' </summary>
		Public Shared Function GetObject(ByVal Import As TransactionImport, ByVal transaction As IGrouping(Of String, XElement), ByVal DateFormat As String, ByVal IsCredit As Boolean) As Purchase
			Return DataPortal.CreateChild(Of Purchase)(Import, transaction, DateFormat, IsCredit)
		End Function

		Private Sub New()
			' require use of factory method
		End Sub

		Private Sub Child_Create(ByVal Import As TransactionImport, ByVal transaction As IGrouping(Of String, XElement), ByVal DateFormat As String, ByVal IsCredit As Boolean)
			' The line list must exist before the row loop below adds to it.
			LoadProperty(_LinesProperty, New List(Of PurchaseLine))
			LoadProperty(_IdProperty, GetNextId())

			' All header fields come from the group's first element, so an empty group makes First
			' throw.
			LoadProperty(_StoreNoProperty, transaction.First.@str_no)
			LoadProperty(_SupplierProperty, SupplierDetailInfo.GetObject(transaction.First.@sup_id))
			LoadProperty(_ReferenceProperty, transaction.First.@inv_no)

			LoadProperty(_IsCreditProperty, IsCredit)
			' ParseExact with a Nothing provider uses the current culture. It throws a
			' FormatException when inv_dt does not match DateFormat.
			LoadProperty(_TransactionDateProperty, Date.ParseExact(transaction.First.@inv_dt, DateFormat, Nothing))

			' Reference and TransactionNumber both carry a 25-character StringLength attribute.
			' The prefix and the separators alone take 8 of those characters.
			LoadProperty(_TransactionNumberProperty, String.Format("{0}-{1}-{2}-{3}", If(IsCredit, "MPCRE", "MPINV"), transaction.First.@str_no, transaction.First.@sup_id, transaction.First.@inv_no))
			LoadProperty(_DescriptionProperty, String.Format("{0} for store: {1} on {2:d}", If(IsCredit, "Credit", "Purchase"), transaction.First.@str_no, Date.ParseExact(transaction.First.@inv_dt, DateFormat, Nothing)))


			' StoreNo has to be loaded before this line, because it selects the store's account
			' map.
			Dim accountDefaults = Import.Defaults.StoreMaps.Store(StoreNo).AccountMaps
			Dim zAccountValue As Decimal = 0
			For Each line In transaction
				Dim cost = Decimal.Parse(line.@trans_net_amt)
				Dim taxAmount = Decimal.Parse(line.@trans_gst_amt)
				' A row with zero GST gets the non-taxable code. Any non-zero amount, including a
				' negative one, gets the taxable code.
				Dim taxCode = If(taxAmount = 0, Import.NonTaxableTaxCodeDetails, Import.TaxableTaxCodeDetails)
				Dim accountDetail As AccountDetailInfo = Nothing
				Dim accountDescription As String = ""

				' Any class letter not listed here, including "Z", leaves accountDetail as
				' Nothing, so that row adds no line.
				Select Case line.@inv_class
					Case "F"
						accountDetail = accountDefaults.FoodCostAccount
						accountDescription = String.Format("Store: {0}, Food", StoreNo)
					Case "P"
						accountDetail = accountDefaults.PaperCostAccount
						accountDescription = String.Format("Store: {0}, Paper", StoreNo)
					Case "S"
						accountDetail = accountDefaults.OperatingSuppliesExpenseAccount
						accountDescription = String.Format("Store: {0}, Operating Supplies", StoreNo)
					Case "G"
						accountDetail = accountDefaults.PromotionExpenseAccount
						accountDescription = String.Format("Store: {0}, Promotion", StoreNo)
					Case "E", "T"
						accountDetail = accountDefaults.OfficeExpenseAccount
						accountDescription = String.Format("Store: {0}, Office Expenses", StoreNo)
					Case "H"
						accountDetail = accountDefaults.HappyMealPromotionExpenseAccount
						accountDescription = String.Format("Store: {0}, Happy Meal Promotion", StoreNo)
					Case "L"
						accountDetail = accountDefaults.LinenExpenseAccount
						accountDescription = String.Format("Store: {0}, Linen", StoreNo)
				End Select

				' Rows with a zero net amount are dropped, whatever their tax amount.
				If cost <> 0 Then
					If accountDetail IsNot Nothing AndAlso line.@inv_class <> "Z" Then
						Lines.Add(PurchaseLine.GetObject(accountDetail, accountDescription, cost, taxAmount, taxCode))
					End If
				End If

				' A "Z" row holds the gross invoice total. Each later non-zero "Z" row overwrites
				' it, so only the last one counts.
				If cost <> 0 AndAlso line.@inv_class = "Z" Then
					zAccountValue = cost + taxAmount

				End If

			Next

			'add z account amount so final invoice total matches
			If zAccountValue <> 0 Then
				' The adjustment is made only when a taxed line exists and the totals differ. For
				' example, lines totalling 110.00 against a "Z" value of 110.05 give the first
				' taxed line AdjustTotal(0.05). If no line carries tax, no adjustment is made.
				If Lines.Any(Function(obj) obj.TaxAmount <> 0) AndAlso Lines.Sum(Function(obj) obj.Total) <> zAccountValue Then

					Dim invalidLine As PurchaseLine = Lines.First(Function(obj) obj.TaxAmount <> 0)
					invalidLine.AdjustTotal(zAccountValue - Lines.Sum(Function(obj) obj.Total))
				End If
			End If

			accountDefaults = Nothing

			' The base creation step runs only after every property and line has been loaded.
			MyBase.Child_Create()
		End Sub

		Private Sub Child_Insert(ByVal parent As TransactionImport)
			OnInsertUpdate(parent)
		End Sub

		Private Sub Child_Update(ByVal parent As TransactionImport)
			OnInsertUpdate(parent)
		End Sub

		''' <summary>
		''' Imported purchases cannot be removed through the data portal. Any delete attempt throws.
		''' </summary>
		Private Sub Child_Delete(ByVal parent As TransactionImport)
			Throw New InvalidOperationException("Not allowed to delete records")
		End Sub

		''' <summary>
		''' The root import is notified only after an Update operation. The null-conditional call
		''' skips a purchase that has no PurchaseList parent.
		''' </summary>
		Protected Overrides Sub Child_OnDataPortalInvokeComplete(ByVal e As DataPortalEventArgs)
			If e.Operation = DataPortalOperations.Update Then
				RootParent?.OnChildRecordSaved(Me)
			End If
		End Sub

		''' <summary>
		''' Insert and update both post a brand-new creditors transaction; the two branches differ
		''' only in the type created. The default analysis code and project are applied at header
		''' level or line level, as the creditors defaults say. They are applied only when the
		''' default is valid and active.
		''' </summary>
		Private Sub OnInsertUpdate(ByVal parent As TransactionImport)
			If IsCredit Then
				'post credit transactions
				Dim credit = PurchaseCredit.NewObject(parent.LastProcessedTransaction, True, False)

				With credit
					.Supplier = Supplier.Id
					.TransactionDate = TransactionDate
					' Forces the posted transaction to be marked as not automatic, whatever
					' default NewObject gave it.
					If .IsAutomatic Then
						.IsAutomatic = False
					End If
					.TransactionNumber = TransactionNumber
					.Reference = Reference
					.Notes = Description
					' Inclusive price mode fits the CostInclusive values below, which take each
					' line's Total including tax.
					.PriceEntryMode = TransactionPriceMode.Inclusive

					If .Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso parent.Defaults.DefaultAnalysisCode.IsValid AndAlso parent.Defaults.DefaultAnalysisCode.AccountActive Then
						.AnalysisCode = parent.Defaults.DefaultAnalysisCode.Id
					End If

					If .Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso parent.Defaults.DefaultProject.IsValid AndAlso parent.Defaults.DefaultProject.Active Then
						.Project = parent.Defaults.DefaultProject.Id
					End If

					For Each line In Lines
						' Every imported line becomes a general ledger line. This copies the
						' account, description, tax code and tax-inclusive total.
						Dim creditLine As IPurchaseTransactionLine = .Lines.AddNew(PurchaseLineType.GL, True)
						creditLine.Account = line.Account.Id
						creditLine.Description = line.Description
						creditLine.TaxCode = line.Tax.Id
						creditLine.CostInclusive = line.Total
						If .Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso parent.Defaults.DefaultAnalysisCode.IsValid AndAlso parent.Defaults.DefaultAnalysisCode.AccountActive Then
							creditLine.AnalysisCode = parent.Defaults.DefaultAnalysisCode.Id
						End If

						If .Defaults.CR.ProjectLevel = TransactionLevelMethod.ByLine AndAlso parent.Defaults.DefaultProject.IsValid AndAlso parent.Defaults.DefaultProject.Active Then
							creditLine.Project = parent.Defaults.DefaultProject.Id
						End If
					Next

				End With

				' Process returns the processed transaction. Storing it on the parent means the
				' next purchase's NewObject call receives it.
				credit = DirectCast(DirectCast(credit, ITransaction).Process(), PurchaseCredit)
				parent.LastProcessedTransaction = credit
			Else
				'post invoice transactions
				Dim invoice = PurchaseInvoice.NewObject(parent.LastProcessedTransaction, True, False)

				With invoice
					' Supplier.Id is read without a null check, so a purchase whose supplier
					' lookup returned Nothing fails here.
					.Supplier = Supplier.Id
					.TransactionDate = TransactionDate
					If .IsAutomatic Then
						.IsAutomatic = False
					End If
					.TransactionNumber = TransactionNumber
					.Reference = Reference
					.Notes = Description
					.PriceEntryMode = TransactionPriceMode.Inclusive

					If .Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader AndAlso parent.Defaults.DefaultAnalysisCode.IsValid AndAlso parent.Defaults.DefaultAnalysisCode.AccountActive Then
						.AnalysisCode = parent.Defaults.DefaultAnalysisCode.Id
					End If

					If .Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader AndAlso parent.Defaults.DefaultProject.IsValid AndAlso parent.Defaults.DefaultProject.Active Then
						.Project = parent.Defaults.DefaultProject.Id
					End If

					For Each line In Lines
						Dim invoiceLine As IPurchaseTransactionLine = .Lines.AddNew(PurchaseLineType.GL, True)
						invoiceLine.Account = line.Account.Id
						invoiceLine.Description = line.Description
						invoiceLine.TaxCode = line.Tax.Id
						invoiceLine.CostInclusive = line.Total
						If .Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso parent.Defaults.DefaultAnalysisCode.IsValid AndAlso parent.Defaults.DefaultAnalysisCode.AccountActive Then
							invoiceLine.AnalysisCode = parent.Defaults.DefaultAnalysisCode.Id
						End If

						If .Defaults.CR.ProjectLevel = TransactionLevelMethod.ByLine AndAlso parent.Defaults.DefaultProject.IsValid AndAlso parent.Defaults.DefaultProject.Active Then
							invoiceLine.Project = parent.Defaults.DefaultProject.Id
						End If
					Next

				End With

				' The processed invoice becomes the parent's LastProcessedTransaction in the same
				' way as a credit does.
				invoice = DirectCast(DirectCast(invoice, ITransaction).Process(), PurchaseInvoice)
				parent.LastProcessedTransaction = invoice
			End If
		End Sub


#End Region

	End Class

End Namespace
