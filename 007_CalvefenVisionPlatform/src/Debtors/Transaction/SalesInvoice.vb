' Builds, validates, loads and deletes sales invoices. It decides which source documents an
' invoice may be built from, and it offers bulk helpers that fill in each line's invoice and
' deliver quantities. The shared CreateInvoice overloads build a new invoice from a periodic bill,
' a finance-charge list or a job retention list, fill in its header and lines, then hand it to
' Process. Each bulk helper switches off the line list's change events while it writes, restores
' them in Finally, and raises a single Lines change so the Lines rules run once. AddBusinessRules
' ties the invoice customer, lines, reference and tax fields together through validation rules,
' and DoCheckRulesWithLocking takes currency and job locks in the database before the base rule
' check runs.
Imports System.Text
Imports Calvefen.Vision.Platform.Common.Contracts
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Contracts.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Debtors
Imports Calvefen.Vision.Platform.Debtors.Contracts
Imports Calvefen.Vision.Platform.Debtors.Contracts.Data
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction
    <Serializable()>
    Partial Public NotInheritable Class SalesInvoice
        Inherits SalesTransaction(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine)


#Region " Business Methods "

        ''' <summary>
        ''' The allowed source types depend on the licensed modules. With sales orders licensed,
        ''' orders, picks and deliveries may feed an invoice; with quotes licensed, quotes may too;
        ''' with neither, the list is empty. A fresh list is built on every read, so callers may
        ''' change it without affecting later reads.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType)
            Get
                Dim result As New List(Of TransactionType)
                If LicenseRights.ModuleRights.HasSalesOrders Then
                    result.Add(TransactionType.SalesOrder)
                    result.Add(TransactionType.SalesPick)
                    result.Add(TransactionType.SalesDelivery)
                End If
                If LicenseRights.ModuleRights.HasSalesQuotes Then
                    result.Add(TransactionType.SalesQuote)
                End If
                Return result
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                Return TransactionType.SalesInvoice
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowsTracking As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The generic Customer of the base transaction is mapped onto InvoiceCustomer, so shared
        ''' base logic that reads or writes Customer works on the invoice customer rather than the
        ''' order or delivery customer.
        ''' </summary>
        Public Overrides Property Customer As Integer
            Get
                Return InvoiceCustomer
            End Get
            Set(value As Integer)
                InvoiceCustomer = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps the base class's customer details consistent with the Customer mapping above by
        ''' returning the invoice customer's details.
        ''' </summary>
        Protected Overrides ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                Return InvoiceCustomerDetails
            End Get
        End Property

        ''' <summary>
        ''' Rechecks the Lines rules when the line list itself reports a change, or when a line's
        ''' QuantityDeliver changes. This happens only while the list raises change events, so the
        ''' bulk helpers below, which switch those events off, avoid a rule check per line write.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is SalesInvoiceLineList Then
                CheckRules(_LinesProperty)
            ElseIf Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is SalesInvoiceLine Then
                If e.PropertyChangedArgs?.PropertyName = "QuantityDeliver" Then
                    CheckRules(_LinesProperty)
                End If
            End If
        End Sub

        Protected Overrides Function GetShortTransactionName() As String
            Return "Invoice"
        End Function

        ''' <summary>
        ''' For each line whose quantities are writable, sets the invoice quantity to the rest of
        ''' the order and the deliver quantity to zero. For example, ordered 10 with 4 already net
        ''' invoiced gives QuantityInvoice 6 and QuantityDeliver 0.
        ''' </summary>
        Public Sub InvoiceAll()
            Try
                ' Without this, every line write would pass through OnChildChanged and could
                ' recheck the Lines rules once per line.
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(
                    Sub(line)
                        If line.CanWriteProperty("QuantityInvoice") Then
                            line.QuantityInvoice = line.QuantityOrder - line.QuantityNetInvoiced
                        End If
                        If line.CanWriteProperty("QuantityDeliver") Then
                            line.QuantityDeliver = 0
                        End If
                    End Sub)
            Finally
                ' Running in Finally restores the events even when a line write throws. The single
                ' PropertyHasChanged on Lines that follows then triggers the Lines rules once for
                ' the whole batch.
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Invoices only what has been delivered but not yet invoiced. The direction flips signs
        ''' for negative-quantity lines so the same test works both ways. For example, ordered -5,
        ''' delivered -3 and invoiced -1 gives direction -1, and -3*-1 - (-1*-1) = 2 &gt;= 0, so
        ''' QuantityInvoice = -3 - (-1) = -2. Lines where net invoiced already exceeds net delivered
        ''' are left unchanged.
        ''' </summary>
        Public Sub InvoiceAllDelivered()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(
                    Sub(line)
                        Dim direction As Integer = If(line.QuantityOrdered < 0, -1, 1)
                        If line.QuantityNetDelivered * direction - line.QuantityNetInvoiced * direction >= 0 Then
                            If line.CanWriteProperty("QuantityInvoice") Then
                                line.QuantityInvoice = line.QuantityNetDelivered - line.QuantityNetInvoiced
                            End If
                            If line.CanWriteProperty("QuantityDeliver") Then
                                line.QuantityDeliver = 0
                            End If
                        End If
                    End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Invoices and delivers everything still outstanding, measuring each quantity against its
        ''' own history. For example, ordered 10, invoiced 4 and delivered 7 gives QuantityInvoice 6
        ''' and QuantityDeliver 3.
        ''' </summary>
        Public Sub InvoiceAndDeliverAll()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(
                    Sub(line)
                        If line.CanWriteProperty("QuantityInvoice") Then
                            line.QuantityInvoice = line.QuantityOrder - line.QuantityNetInvoiced
                        End If
                        If line.CanWriteProperty("QuantityDeliver") Then
                            line.QuantityDeliver = line.QuantityOrder - line.QuantityNetDelivered
                        End If
                    End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Caps both quantities at the allocated quantity and at what remains on the order, and
        ''' gives zero to lines with a negative order quantity. For example, ordered 10 with 2
        ''' invoiced leaves 8: allocated 5 invoices 5, while allocated 9 invoices 8. The deliver
        ''' quantity is worked out the same way against QuantityNetDelivered.
        ''' </summary>
        Public Sub InvoiceAndDeliverAllAllocated()
            Try
                Lines.RaiseListChangedEvents = False
                For Each line In Lines
                    If line.CanWriteProperty("QuantityInvoice") Then
                        If line.QuantityOrder < 0 Then
                            line.QuantityInvoice = 0
                        ElseIf line.QuantityAllocated <= line.QuantityOrder - line.QuantityNetInvoiced Then
                            line.QuantityInvoice = line.QuantityAllocated
                        ElseIf line.QuantityAllocated > line.QuantityOrder - line.QuantityNetInvoiced Then
                            line.QuantityInvoice = line.QuantityOrder - line.QuantityNetInvoiced
                        End If
                    End If
                    If line.CanWriteProperty("QuantityDeliver") Then
                        If line.QuantityOrder < 0 Then
                            line.QuantityDeliver = 0
                        ElseIf line.QuantityAllocated <= line.QuantityOrder - line.QuantityNetDelivered Then
                            line.QuantityDeliver = line.QuantityAllocated
                        ElseIf line.QuantityAllocated > line.QuantityOrder - line.QuantityNetDelivered Then
                            line.QuantityDeliver = line.QuantityOrder - line.QuantityNetDelivered
                        End If
                    End If
                Next
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Locks the currency only when the exchange rate is floating and the currency is not the
        ''' base currency. The job lock always runs, even with an empty job table when no line is a
        ''' JC line. Both locks are taken before MyBase.DoCheckRulesWithLocking runs.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            ' A one-column, one-row table carrying the invoice currency Id, passed to the
            ' procedure as the @Currencies table parameter.
            Using lockingTable As New DataTable()
                lockingTable.Columns.Add("CurrencyId", GetType(Integer))
                lockingTable.Rows.Add(CurrencyDetails.Id)
                If Not ExchangeRateIsFixed And Not CurrencyDetails.IsBaseCurrency Then
                    ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", New Dictionary(Of String, Object) From {
                        {"@Currencies", lockingTable}
                    }, False)
                End If
            End Using

            Dim lockingTable2 As New DataTable()
            lockingTable2.Columns.Add("JobId", GetType(Integer))
            ' Collects the Account of every JC line, which for those lines is the job Id. Distinct
            ' keeps each job in the lock table once, even when several lines post to the same job.
            For Each jobId In Lines.Cast(Of ISalesTransactionLine).Where(Function(obj) obj.AccountType = SalesLineType.JC) _
                .Select(Function(obj) obj.Account).Distinct
                lockingTable2.Rows.Add(jobId)
            Next
            ScalarCommand.ExecuteNonQuery("[jc].[lockJobProcessing]", New Dictionary(Of String, Object) From {
                {"@Jobs", lockingTable2}
            }, False)

            MyBase.DoCheckRulesWithLocking()
        End Sub


#Region " Static Factory Methods "

        ''' <summary>
        ''' Entry point for periodic bills. It always asks for the sequence number to be
        ''' incremented, and returns the new invoice Id, or 0 when the private overload builds
        ''' nothing.
        ''' </summary>
        Public Shared Function CreateInvoice(Transaction As PeriodicBill,
                                             OverrideAutomaticNumbering As Boolean) As Integer
            Return CreateInvoice(CType(Transaction, ISalesTransaction), OverrideAutomaticNumbering, True)
        End Function

        ''' <summary>
        ''' Builds and processes an invoice from finance-charge entries. All entries must share one
        ''' non-zero customer. The header's customers, project, analysis code and sales
        ''' representative come from the first entry, so the list must hold at least one entry.
        ''' </summary>
        Public Shared Function CreateInvoice(sourceTransaction As SalesInvoice, financeChargeLines As List(Of FinanceChargeWizardInfo), notes As String, OverrideAutomaticNumbering As Boolean, Reference As String) As SalesInvoice

            ' With two different CustomerIds, Distinct leaves a count of 2 and the call throws
            ' before any invoice object is created.
            If financeChargeLines.Select(Function(b) b.CustomerId).Distinct().Count() > 1 Then
                Throw New ArgumentException("Sales Invoice lines must be applicable to a single customer only.")
            End If

            If financeChargeLines.Any(Function(obj) obj.CustomerId = 0) Then
                Throw New ArgumentException("Sales Invoice lines require a customer for each line.")
            End If

            Dim invoice As SalesInvoice
            invoice = CalvefenTransactionBase(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine).NewObject(sourceTransaction, True, True)
            invoice.AutoGeneratedTransaction = True
            ' All three customer roles are set to the same customer, so order, delivery and
            ' invoice accounts match for a finance-charge invoice.
            invoice.InvoiceCustomer = financeChargeLines.Item(0).CustomerId
            invoice.DeliveryCustomer = financeChargeLines.Item(0).CustomerId
            invoice.OrderCustomer = financeChargeLines.Item(0).CustomerId

            invoice.Project = financeChargeLines.Item(0).Project
            invoice.AnalysisCode = financeChargeLines.Item(0).AnalysisCode
            invoice.SalesRepresentative = financeChargeLines.Item(0).SalesRepresentative

            invoice.Reference = Reference

            ' Exclusive pricing matches the ChargeExclusive amounts set on each line below.
            invoice.PriceEntryMode = TransactionPriceMode.Exclusive

            Dim salesLine As GLSalesInvoiceLine
            For Each chargeLine As FinanceChargeWizardInfo In financeChargeLines
                salesLine = GLSalesInvoiceLine.NewObject
                invoice.Lines.Add(salesLine)
                salesLine.Account = chargeLine.AccountId
                salesLine.Quantity = chargeLine.Quantity
                ' The entry's tax code is copied only when the customer is taxable and has no tax
                ' code of its own (Id 0). Otherwise TaxCode is not set here.
                If invoice.CustomerDetails.TaxStatus = CustomerTaxStatus.Taxable AndAlso invoice.CustomerDetails.TaxCode.Id = 0 Then
                    salesLine.TaxCode = chargeLine.TaxCodeId
                End If
                salesLine.ChargeExclusive = chargeLine.FinanceChargeAmount

                salesLine.Description = chargeLine.Description

                ' Every line takes the project, analysis code and sales representative of the
                ' first entry, not of its own entry, and each line gets the same notes.
                salesLine.Project = financeChargeLines(0).Project
                salesLine.AnalysisCode = financeChargeLines(0).AnalysisCode
                salesLine.SalesRepresentative = financeChargeLines(0).SalesRepresentative
                salesLine.Notes = notes

                salesLine.ClearUnitCost()
            Next

            ' Numbering is overridden only when the caller asks for it and the finance-charge
            ' wizard has an auto generator. In that case automatic numbering is switched off and
            ' the number comes from that generator's sequence.
            If OverrideAutomaticNumbering AndAlso TransactionAutoNumber.UseAutoGenerator(GetType(FinanceChargeWizard)) Then
                If invoice.IsAutomatic Then invoice.IsAutomatic = False
                invoice.TransactionNumber = TransactionAutoNumber.GetNext(GetType(FinanceChargeWizard))
            End If

            ' Processing goes through the ITransaction interface, and the caller receives the
            ' object Process returns, cast back to SalesInvoice.
            Return CType(CType(invoice, Core.Transaction.ITransaction).Process, SalesInvoice)

        End Function

        ''' <summary>
        ''' Builds and processes an invoice from job retention entries, with the same single,
        ''' non-zero customer checks as the finance-charge overload. The header customers and
        ''' Reference come from the first entry. Depending on the receivables defaults, the project,
        ''' analysis code and sales representative go on the header (ByHeader) or on each line
        ''' (ByLine).
        ''' </summary>
        Public Shared Function CreateInvoice(sourceTransaction As SalesInvoice, projectId As Integer, analysisCodeId As Integer, salesRepresentativeId As Integer, retentionLines As IEnumerable(Of JobCosting.Transaction.JobRetentionWizardInfo), OverrideAutomaticNumbering As Boolean, TransactionDate As Date) As SalesInvoice
            If retentionLines.Select(Function(b) b.CustomerId).Distinct().Count() > 1 Then
                Throw New ArgumentException("Sales Invoice lines must be applicable to a single customer only.")
            End If

            If retentionLines.Any(Function(obj) obj.CustomerId = 0) Then
                Throw New ArgumentException("Sales Invoice lines require a customer for each line.")
            End If

            Dim invoice = CalvefenTransactionBase(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine).NewObject(sourceTransaction, True, True)

            invoice.InvoiceCustomer = retentionLines(0).CustomerId
            invoice.DeliveryCustomer = retentionLines(0).CustomerId
            invoice.OrderCustomer = retentionLines(0).CustomerId
            invoice.Reference = retentionLines(0).Reference
            invoice.TransactionDate = TransactionDate

            invoice.PriceEntryMode = TransactionPriceMode.Exclusive

            ' Numbering is applied before the header-level defaults, using the retention wizard's
            ' generator.
            If OverrideAutomaticNumbering AndAlso TransactionAutoNumber.UseAutoGenerator(GetType(JobCosting.Transaction.JobRetentionWizard)) Then
                If invoice.IsAutomatic Then invoice.IsAutomatic = False
                invoice.TransactionNumber = TransactionAutoNumber.GetNext(GetType(JobCosting.Transaction.JobRetentionWizard))
            End If

            If invoice.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then invoice.Project = projectId
            If invoice.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then invoice.AnalysisCode = analysisCodeId
            If invoice.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then invoice.SalesRepresentative = salesRepresentativeId

            For Each retention As JobCosting.Transaction.JobRetentionWizardInfo In retentionLines
                Dim line As GLSalesInvoiceLine = invoice.Lines.AddNew(SalesLineType.GL, True)
                ' Every retention line posts to the retention control account of the invoice
                ' customer's group.
                line.Account = invoice.InvoiceCustomerDetails.Group.RetentionControl.Id
                ' A quantity of plus or minus one carries the sign of the amount. For example, an
                ' amount of -250 gives quantity -1.
                line.Quantity = If(retention.Amount < 0, -1, 1)
                ' A TaxCode of 0 means the entry has none, so the line's tax code is left as it
                ' is.
                If retention.TaxCode <> 0 Then line.TaxCode = retention.TaxCode
                ' The charge is the retention amount times the BuyRate of the customer group's
                ' currency. For example, 100 at a rate of 1.5 gives a ChargeExclusive of 150.
                line.ChargeExclusive = retention.Amount * invoice.CustomerDetails.Group.Currency.BuyRate
                line.Description = (String.Format("Retention for job {0} due on {1:d}", retention.JobCode, retention.DueDate))

                line.Project = retention.Project
                ' The line keeps the entry's own project. It falls back to projectId only when the
                ' entry has no project, projects are forced, and projects are set per line.
                If retention.Project = 0 AndAlso invoice.Defaults.DR.ForceProject AndAlso invoice.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByLine Then
                    line.Project = projectId
                End If
                If invoice.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then line.AnalysisCode = analysisCodeId
                If invoice.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then line.SalesRepresentative = salesRepresentativeId

                line.ClearUnitCost()
            Next

            Return CType(CType(invoice, Core.Transaction.ITransaction).Process, SalesInvoice)
        End Function

        ''' <summary>
        ''' Rejects quotes and orders outright. It builds an invoice only when the source has no
        ''' order, and returns the processed invoice's Id in that case or 0 otherwise.
        ''' </summary>
        Private Shared Function CreateInvoice(Transaction As ISalesTransaction,
                                             OverrideAutomaticNumbering As Boolean,
                                             ForceSequenceNumberIncrement As Boolean) As Integer

            If TypeOf Transaction Is SalesQuote OrElse TypeOf Transaction Is SalesOrder Then
                Throw New ArgumentException("Invalid transaction type passed to update order routine")
            End If

            If Not Transaction.HasOrder Then
#Region " Generate Invoice "

                ' The header is built and checked first, so lines are added to an invoice that
                ' already holds the source's customers, currency context and numbering.
                Dim newInvoice As SalesInvoice = CreateSalesInvoiceHeader(Transaction, OverrideAutomaticNumbering, ForceSequenceNumberIncrement)

                ' Add new invoice lines for each line not fully shipped on sales order
                With newInvoice
                    Try
                        .Lines.RaiseListChangedEvents = False
                        For Each line As ISalesTransactionLine In Transaction.Lines
                            ' Preventing Transactions with zero "Quantity for Invoicing".
                            If line.QuantityForOrder <> 0 Then
                                AddNewInvoiceLine(newInvoice, line, Transaction)
                            End If
                        Next
                    Finally
                        .Lines.RaiseListChangedEvents = True
                        ' The rules are checked once, with the OnFetch state, after all lines
                        ' exist, rather than once per added line.
                        .CheckRules(ValidationRuleState.OnFetch)
                    End Try

                    ' Assigning the Process result back means the Id returned below comes from the
                    ' processed object.
                    newInvoice = newInvoice.Process()
                End With
                Return newInvoice.Id

#End Region
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Copies the source's header fields into a new invoice. The customers and delivery address
        ''' are written with LoadProperty, which in CSLA bypasses the property setters and the rules
        ''' attached to them, so InvoiceCustomerUpdated does not rearrange the customers while they
        ''' are being copied.
        ''' </summary>
        Private Shared Function CreateSalesInvoiceHeader(Transaction As ISalesTransaction,
                                                         OverrideAutomaticNumbering As Boolean,
                                                         ForceSequenceNumberIncrement As Boolean) As SalesInvoice
            Dim newInvoice As SalesInvoice

            newInvoice = CalvefenTransactionBase(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine). _
                NewObject(Transaction, True, ForceSequenceNumberIncrement)

            With newInvoice
                ' Extended properties are copied first, before any other header value is set.
                .ExtendedProperties.CopyExtendedProperties(Transaction)
                .AutoGeneratedTransaction = True
                .LoadProperty(_OrderCustomerProperty, Transaction.OrderCustomer)
                .LoadProperty(_DeliveryCustomerProperty, Transaction.DeliveryCustomer)
                .LoadProperty(_InvoiceCustomerProperty, Transaction.InvoiceCustomer)
                .Reference = Transaction.Reference
                .AnalysisCode = Transaction.AnalysisCode
                .Project = Transaction.Project
                .TransactionDate = Transaction.TransactionDate
                .DiscountPercentage = Transaction.DiscountPercentage
                .Notes = Transaction.Notes
                .PriceEntryMode = Transaction.PriceEntryMode
                .SalesRepresentative = Transaction.SalesRepresentative
                .Instructions = Transaction.Instructions
                .LoadProperty(_DeliveryAddressIdProperty, Transaction.DeliveryAddressId)
                .LoadProperty(_DeliveryAddressProperty, Transaction.DeliveryAddress)
                ' The source's number is reused when the invoice is manually numbered, or when an
                ' override is asked for. In the override case, automatic numbering is switched off
                ' first so the copied number is kept.
                If Not .IsAutomatic OrElse OverrideAutomaticNumbering Then
                    If .IsAutomatic Then .IsAutomatic = False
                    .TransactionNumber = Transaction.TransactionNumber
                End If
                .CheckRules(ValidationRuleState.OnFetch)
            End With
            Return newInvoice
        End Function

        ''' <summary>
        ''' Adds a line of the same account type as the source line and copies its account, pricing,
        ''' coding and notes.
        ''' </summary>
        Private Shared Function AddNewInvoiceLine(invoice As SalesInvoice,
                                                  line As ISalesTransactionLine,
                                                  sourceTransaction As ISalesTransaction) As ISalesTransactionLine
            Dim invoiceLine As SalesInvoiceLine
            With invoice
                invoiceLine = .Lines.AddNew(line.AccountType, True)
                With invoiceLine
                    .ExtendedProperties.CopyExtendedProperties(line)
                    .Account = line.Account
                    .AnalysisCode = line.AnalysisCode
                    .DeliveryDate = line.DeliveryDate
                    .Description = line.Description
                    ' The order, invoice and deliver quantities are first cleared to zero and then
                    ' all set to the source's QuantityForOrder, so the new line invoices and
                    ' delivers its whole outstanding quantity. For example, QuantityForOrder 3
                    ' gives 3 for all three.
                    .QuantityOrder = 0
                    .QuantityInvoice = 0
                    .QuantityDeliver = 0
                    .QuantityOrder = line.QuantityForOrder
                    .QuantityInvoice = line.QuantityForOrder
                    .QuantityDeliver = line.QuantityForOrder
                    .UnitChargeExclusive = line.UnitChargeExclusive
                    .UnitChargeInclusive = line.UnitChargeInclusive
                    .DiscountPercentage = line.DiscountPercentage
                    .Notes = line.Notes
                    .Project = line.Project
                    .SalesRepresentative = line.SalesRepresentative
                    .TaxCode = line.TaxCode
                    .PricingMethod = line.PricingMethod
                    ' BaseUnitCost is copied only when this line type allows it to be written.
                    If .CanWriteProperty("BaseUnitCost") Then
                        .BaseUnitCost = line.BaseUnitCost
                    End If

                    ' Only periodic-bill sources are recorded as the line's source document.
                    ' ToString("g") stores the enum member's name.
                    If sourceTransaction.TransactionType = TransactionType.PeriodicBill Then
                        .SourceDocumentType = sourceTransaction.TransactionType.ToString("g")
                        .SourceDocumentId = sourceTransaction.TransactionId
                    End If

                    ' Location and unit of measure are copied only for IC and IR lines.
                    If (invoiceLine.AccountType = SalesLineType.IC OrElse
                        invoiceLine.AccountType = SalesLineType.IR) Then
                        .Location = line.Location
                        .UnitOfMeasure = line.UnitOfMeasure
                    End If

                End With
            End With
            Return invoiceLine
        End Function

        ''' <summary>
        ''' Once the invoice customer's details are valid, the customer name, tax number and address
        ''' fields are writable only when TaxInformationRequired is true. All other properties, and
        ''' these same fields while the details are not valid, defer to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Dim Result As Boolean
            If propertyName.Equals(_CustomerNameProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            ElseIf propertyName.Equals(_TaxNumberProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            ElseIf propertyName.Equals(_StreetProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            ElseIf propertyName.Equals(_StateProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            ElseIf propertyName.Equals(_SuburbProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            ElseIf propertyName.Equals(_PostCodeProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            ElseIf propertyName.Equals(_CountryProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Result = TaxInformationRequired
            Else
                Result = MyBase.CanWriteProperty(propertyName)
            End If
            Return Result
        End Function

#End Region

        ''' <summary>
        ''' The trailing number on each rule is its CSLA priority; rules on the same property run in
        ''' ascending priority. On InvoiceCustomer, for example, InvoiceCustomerUpdated (1) runs
        ''' before UpdateTaxInfo (2) and StopInvoicesValidated (5).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The automatic-number duplicate check looks up SalesInvoiceNumber in the invoice
            ' table, using the Id and IsAutomatic properties passed to it.
            ValidationRules.AddRule(Of SalesInvoice, NoAutoNumberDuplicatesAllowedArgs)(
                                AddressOf NoDuplicateAutoTransactionNumberAllowed,
                                New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[dr].[SalesInvoice]", "SalesInvoiceNumber", "SalesInvoiceId", Nothing))

            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf PreventDuplicateTransactionNumber,
                _TransactionNumberProperty, 1)
            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf UpdateTaxInfo,
                _InvoiceCustomerProperty, 2)
            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf StopInvoicesValidated,
                _InvoiceCustomerProperty, 5)
            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf ValidateOverCreditLimit,
                _LinesProperty, 1)
            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf MustHaveAtLeastOneInvoicedOrDeliveredItem,
                _LinesProperty, 5)
            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf InvoiceCustomerUpdated,
                _InvoiceCustomerProperty, 1)
            ' The duplicate-reference check is scoped to the customer by CustomerId, so the same
            ' Reference for two different customers is not matched.
            ValidationRules.AddRule(Of SalesInvoice, NoDuplicateReferenceAllowedArgs)(
                AddressOf WarnOnDuplicateReference,
                New NoDuplicateReferenceAllowedArgs(
                _ReferenceProperty,
                _InvoiceCustomerProperty,
                "[dr].[SalesInvoice]",
                "SalesInvoiceId",
                "CustomerId",
                "Reference",
                GetType(SalesInvoice).Name.ToFriendlyName,
                Nothing))
            ' Because the reference check depends on the customer, changing InvoiceCustomer also
            ' rechecks the Reference rules.
            ValidationRules.AddDependentProperty(_InvoiceCustomerProperty, _ReferenceProperty)

            ValidationRules.AddRule(Of SalesInvoice)(
                AddressOf TaxInvoiceInformationRequired,
                _TaxNumberProperty)
            ' Lines, Street and CustomerName all feed the tax invoice information check on
            ' TaxNumber. The True argument makes the Street and CustomerName links bidirectional,
            ' so changes in either direction recheck both.
            ValidationRules.AddDependentProperty(_LinesProperty, _TaxNumberProperty)
            ValidationRules.AddDependentProperty(_StreetProperty, _TaxNumberProperty, True)
            ValidationRules.AddDependentProperty(_CustomerNameProperty, _TaxNumberProperty, True)
        End Sub

        ''' <summary>
        ''' An invoice needs at least one line that invoices or delivers something.
        ''' </summary>
        Private Shared Function MustHaveAtLeastOneInvoicedOrDeliveredItem(target As SalesInvoice, e As Csla.Validation.RuleArgs) As Boolean
            ' The description is set before the test, so it is in place whenever the rule fails.
            ' For example, a single line with QuantityInvoice 0 and QuantityDeliver 2 passes; an
            ' invoice with no lines fails.
            e.Description = "At least one line must have an invoice or deliver quantity"
            Return target.Lines.Any(Function(obj) obj.QuantityInvoice <> Decimal.Zero OrElse obj.QuantityDeliver <> Decimal.Zero)
        End Function

        Private Shared Function StopInvoicesValidated(target As SalesInvoice, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed OrElse target.AutoGeneratedTransaction Then Return True

            If target.InvoiceCustomerDetails.StopInvoices Then
                If target.InvoiceCustomerDetails.CreditHoldReason.Trim <> String.Empty Then
                    e.Description = String.Format("Customer is flagged to stop invoices! {0} Reason: {1}",
                                                  vbCrLf,
                                                  target.InvoiceCustomerDetails.CreditHoldReason)
                Else
                    e.Description = "Customer is flagged to stop invoices!"
                End If
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Only new, manually numbered invoices are checked against sales order and sales delivery
        ''' numbers. Each table is checked only when its type has no auto generator. The delivery
        ''' check is skipped once the order check has failed, so in that case the message names
        ''' Sales Order.
        ''' </summary>
        Private Shared Function PreventDuplicateTransactionNumber(target As SalesInvoice, e As Csla.Validation.RuleArgs) As Boolean
            Dim result As Boolean = True
            Dim SourceString As String = ""
            If target.IsNew AndAlso Not target.IsAutomatic Then
                If Not TransactionAutoNumber.UseAutoGenerator(GetType(SalesOrder)) Then
                    result = NoDuplicatesAllowed(target, _
                                                 New NoDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                                                             "[dr].[SalesOrder]", _
                                                                             "SalesOrderNumber", _
                                                                             "SalesOrderId", _
                                                                             Nothing))
                    SourceString = "Sales Order"
                End If
                If result AndAlso Not TransactionAutoNumber.UseAutoGenerator(GetType(SalesDelivery)) Then
                    result = NoDuplicatesAllowed(target, _
                                                 New NoDuplicatesAllowedArgs(_TransactionNumberProperty, _
                                                                             "[dr].[SalesDelivery]", _
                                                                             "SalesDeliveryNumber", _
                                                                             "SalesDeliveryId", _
                                                                             Nothing))
                    SourceString = "Sales Delivery"
                End If
            End If
            e.Description = String.Format("A {0} with this value already exists", SourceString)
            Return result
        End Function

        ''' <summary>
        ''' Runs only when the rule state is None and the invoice is not processed. It moves the
        ''' chosen customer between the order, delivery and invoice roles according to the
        ''' customers' InvoiceAccountRequired, DeliveryAccountRequired and HeadOffice settings. The
        ''' order customer is changed only while the invoice has no lines.
        ''' </summary>
        Private Shared Function InvoiceCustomerUpdated(target As SalesInvoice, e As Csla.Validation.RuleArgs) As Boolean
            'rules surrounding setting & updating an invoice customer
            If target.RuleState <> ValidationRuleState.None OrElse target.IsProcessed Then Return True
            ' The original invoice customer is saved before any role is reassigned, so both
            ' branches below work from the value that triggered the rule, even after
            ' InvoiceCustomer is changed further down.
            Dim InitialInvoiceCustomer As Integer = target.InvoiceCustomer
            Dim InvoiceCustomerDetails As CustomerDetailInfo = target.InvoiceCustomerDetails
            'If the Invoice customer's group does not allow For invoice account orders there can be no invoice account
            If Not target.OrderCustomerDetails.InvoiceAccountRequired OrElse Not target.DeliveryCustomerDetails.InvoiceAccountRequired Then
                'if the invoice account is being changed
                'clear it from the header & add to order customer & delivery customer
                'where in recommission we get order customer = invoice customer and order account, delivery account, and invoice cusyoer are different
                'look for a change & make it if its not NOT A CHANGE, only existing and required
                If target.InvoiceCustomer <> 0 AndAlso (target.OrderCustomer = 0 OrElse target.OrderCustomer <> target.InvoiceCustomer) AndAlso
                    target.InvoiceCustomerDetails.InvoiceAccountRequired Then
                    'apply the change of clearing.
                    If Not target.Lines.Any Then
                        ' The order customer keeps its own value if it requires an invoice
                        ' account, and otherwise takes the original invoice customer.
                        target.LoadProperty(_OrderCustomerProperty, If(target.OrderCustomerDetails.InvoiceAccountRequired, target.OrderCustomer, InitialInvoiceCustomer))
                    End If
                    target.LoadProperty(_DeliveryCustomerProperty, If(target.DeliveryCustomerDetails.InvoiceAccountRequired, target.DeliveryCustomer, InitialInvoiceCustomer))
                    ' The invoice customer is cleared to 0 when the order customer requires an
                    ' invoice account, and otherwise keeps its original value.
                    target.InvoiceCustomer = If(target.OrderCustomerDetails.InvoiceAccountRequired, 0, InitialInvoiceCustomer)
                ElseIf (target.InvoiceCustomer <> 0 AndAlso target.OrderCustomerDetails.HeadOffice <> InitialInvoiceCustomer) OrElse
                    target.DeliveryCustomerDetails.HeadOffice <> InitialInvoiceCustomer Then
                    If Not target.Lines.Any Then
                        target.LoadProperty(_OrderCustomerProperty, If(target.OrderCustomer = target.InvoiceCustomer AndAlso target.OrderCustomerDetails.DeliveryAccountRequired, target.OrderCustomer, InitialInvoiceCustomer))
                    End If
                    ' The delivery customer is cleared to 0 when the invoice customer needs a
                    ' separate delivery account or has branch accounts, and otherwise becomes the
                    ' invoice customer.
                    target.LoadProperty(_DeliveryCustomerProperty, If(InvoiceCustomerDetails.DeliveryAccountRequired OrElse InvoiceCustomerDetails.BranchAccounts.Any, 0, InitialInvoiceCustomer))
                End If
            End If

            ' Whichever branch ran, the order and delivery customer rules are rechecked and the
            ' credit limit rule is evaluated with the same args. This rule itself always returns
            ' True.
            target.CheckRules(_OrderCustomerProperty)
            target.CheckRules(_DeliveryCustomerProperty)
            ValidateOverCreditLimit(target, e)
            Return True
        End Function

#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances come only from the shared factory methods and
        ''' the base class.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " ITransaction - COPY THIS FUNCTION INTO EACH OBJECT "

        Public Shared Overloads Function GetObject(sourceObject As Core.Transaction.ITransaction,
                                         transactionNumber As String) As SalesInvoice
            Dim id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber",
                                        "SalesInvoiceId", "[dr].[SalesInvoice]", "SalesInvoiceNumber"),
                                        "@TransactionNumber", transactionNumber)
            If id.HasValue Then
                Return GetObject(sourceObject, id.Value)
            Else
                Throw New DoesNotExistException(GetType(SalesInvoice))
            End If
        End Function

        Public Shared Function NewObjectFrom(sourceObject As Core.Transaction.ITransaction,
                                             transactionType As TransactionType,
                                             TransactionId As Integer,
                                             updateMode As InvoiceUpdateType) As SalesInvoice
            ' A single source Id is wrapped in a one-item list so both overloads share one path.
            Return NewObjectFrom(sourceObject, transactionType, New List(Of Integer)() From {TransactionId}, updateMode)
        End Function

        Public Shared Function NewObjectFrom(sourceObject As Core.Transaction.ITransaction,
                                             transactionType As TransactionType,
                                             TransactionIds As List(Of Integer),
                                             updateMode As InvoiceUpdateType) As SalesInvoice

            ' Each Id is added as a source document of the given type, in list order, before the
            ' chosen bulk helper sets the line quantities.
            Dim invoice = CalvefenTransactionBase(Of SalesInvoice, SalesInvoiceLineList, SalesInvoiceLine).NewObject(sourceObject, False, False)

            For Each obj As Integer In TransactionIds
                invoice.AddSourceDocument(obj, transactionType)
            Next

            ' Each of the three InvoiceUpdateType members maps to its bulk helper. There is no
            ' Case Else, so any other value leaves the lines as AddSourceDocument produced them.
            Select Case updateMode
                Case InvoiceUpdateType.InvoiceAllDelivered : invoice.InvoiceAllDelivered()
                Case InvoiceUpdateType.InvoiceAll : invoice.InvoiceAll()
                Case InvoiceUpdateType.InvoiceAndDeliverAll : invoice.InvoiceAndDeliverAll()
            End Select

            Return invoice

        End Function

#End Region

#Region " Shared "

        ''' <summary>
        ''' Selects which bulk quantity helper NewObjectFrom applies after the source documents are
        ''' added.
        ''' </summary>
        Public Enum InvoiceUpdateType
            InvoiceAllDelivered
            InvoiceAll
            InvoiceAndDeliverAll
        End Enum

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A copy made as new drops every DP line. ToList takes a snapshot, so Remove can run on
        ''' Lines without changing the list being looped over.
        ''' </summary>
        Protected Overrides Sub CloneAsNew()
            MyBase.CloneAsNew()
            Lines.ToList.ForEach(Sub(ln)
                                     If ln.AccountType = SalesLineType.DP Then
                                         Lines.Remove(ln)
                                     End If
                                 End Sub)
        End Sub

        ''' <summary>
        ''' A new invoice starts with an empty line list, loaded without going through the Lines
        ''' setter.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.LoadProperty(_LinesProperty, SalesInvoiceLineList.NewList())
        End Sub

        ''' <summary>
        ''' Reads three result sets in order: the header, the invoice lines, then the manufacture
        ''' material lines. The NextResult calls must match the order in which the stored procedure
        ''' returns its sets.
        ''' </summary>
        Protected Overrides Sub OnFetch(Id As Integer)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getSalesInvoice]"
                    cmd.Parameters.AddWithValue("@SalesInvoiceId", Id)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' A missing row means the Id does not exist, so nothing further is loaded.
                        If Not dr.Read Then Throw New DoesNotExistException(GetType(SalesInvoice))

                        LoadProperty(_IdProperty, dr.GetInteger("SalesInvoiceId"))
                        LoadProperty(_TransactionNumberProperty, dr.GetString("SalesInvoiceNumber"))
                        ' IsAutomatic is set to True only when automatic numbering is in use;
                        ' otherwise it keeps its current value.
                        If UseAutomaticNumbering Then
                            LoadProperty(_IsAutomaticProperty, True)
                        End If
                        LoadProperty(_OrderCustomerProperty, dr.GetInteger("OrderCustomerId"))
                        LoadProperty(_DeliveryCustomerProperty, dr.GetInteger("DeliveryCustomerId"))
                        LoadProperty(_InvoiceCustomerProperty, dr.GetInteger("InvoiceCustomerId"))
                        LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
                        LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
                        LoadProperty(_DeliveryDateProperty, dr.GetDateTime("DeliveryDate"))
                        LoadProperty(_AgingDateProperty, dr.GetDateTime("AgingDate"))
                        LoadProperty(_DiscountPercentageProperty, dr.GetDecimal("DiscountPercentage"))
                        LoadProperty(_AnalysisCodeProperty, dr.GetInteger("AnalysisCodeId"))
                        LoadProperty(_SalesRepresentativeProperty, dr.GetInteger("SalesRepresentativeId"))
                        LoadProperty(_ProjectProperty, dr.GetInteger("ProjectId"))
                        LoadProperty(_LocationProperty, dr.GetInteger("LocationId"))
                        LoadProperty(_NotesProperty, dr.GetString("Notes"))
                        LoadProperty(_ExchangeRateProperty, dr.GetDecimal("ExchangeRate"))
                        LoadProperty(_ExchangeRateIsFixedProperty, dr.GetBoolean("ExchangeRateIsFixed"))
                        LoadProperty(_DeliveryAddressIdProperty, dr.GetInteger("DeliveryAddressId"))
                        LoadProperty(_DeliveryMethodProperty, dr.GetInteger("DeliveryMethodId"))
                        LoadProperty(_InstructionsProperty, dr.GetString("DeliveryInstructions"))
                        LoadProperty(_CustomerNameProperty, dr.GetString("CustomerName"))
                        LoadProperty(_StreetProperty, dr.GetString("Street"))
                        LoadProperty(_SuburbProperty, dr.GetString("Suburb"))
                        LoadProperty(_StateProperty, dr.GetString("State"))
                        LoadProperty(_PostCodeProperty, dr.GetString("PostCode"))
                        LoadProperty(_CountryProperty, dr.GetString("Country"))
                        LoadProperty(_TaxNumberProperty, dr.GetString("TaxNumber"))
                        LoadProperty(_SignatureProperty, CType(dr.GetValue("Signature"), Byte()))
                        ' A posted invoice is marked processed, which makes StopInvoicesValidated
                        ' and InvoiceCustomerUpdated return early.
                        If dr.GetBoolean("IsPosted") Then MarkProcessed()
                        ' The stored TaxInclusive flag maps onto the price entry mode: True gives
                        ' Inclusive, False gives Exclusive.
                        If dr.GetBoolean("TaxInclusive") Then
                            LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Inclusive)
                        Else
                            LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
                        End If

                        ' The address text is taken from the delivery address list entry with a
                        ' matching Id. With no match, DeliveryAddress is not loaded.
                        For Each address In Me.DeliveryAddressList
                            If address.Id = Me.DeliveryAddressId Then
                                LoadProperty(_DeliveryAddressProperty, address.ToString)
                            End If
                        Next

                        ' The audit values are written straight to the base class fields instead
                        ' of through properties.
                        MyBase._CreatedBy = dr.GetString("CreatedBy")
                        MyBase._CreationDateTime = dr.GetDateTime("CreatedOn")
                        MyBase._LastModifiedBy = dr.GetString("LastModifiedBy")
                        MyBase._LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

                        dr.NextResult()
                        ' The lines are read with the invoice's CurrencyDetails, after the header
                        ' values have been loaded.
                        LoadProperty(_LinesProperty, SalesInvoiceLineList.GetList(dr, Me.CurrencyDetails))

                        ' Get Manufacture Material Lines
                        dr.NextResult()
                        LoadProperty(_MaterialsProperty,
                                     Common.Transaction.ManufactureMaterialLineList.GetList(dr, TransactionType.SalesInvoice))

                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes a delete entry to the application log, then runs the delete procedure for the Id.
        ''' Both steps run inside the same company connection manager scope.
        ''' </summary>
        Protected Overrides Sub OnDelete(Id As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, ApplicationLogAction.Delete)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesInvoice]"
                    With cmd.Parameters
                        .AddWithValue("@SalesInvoiceId", Id)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
