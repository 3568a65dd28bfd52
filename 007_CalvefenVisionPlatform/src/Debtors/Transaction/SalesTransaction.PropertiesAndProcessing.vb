' Holds the sales transaction's header data (customer name and address, signature, delivery
' method, head office setting, extended properties) and works out money figures from the lines:
' totals, tax, margin and service ledger postings. PayAndProcess checks a receipt, stores it in
' the Receipt field and calls ITransaction.Process. The DoProcess and DoAfterProcess overrides
' mark every line dirty before saving, then process the stored receipt and clear the validation
' override. The ValidationOverridden flag is shared by OverrideValidation, AllowWriteAfterProcess
' and DoAfterProcess. RefreshCharges and ClearNewLines both mute list events while they change
' many lines, then raise one Lines change at the end.
Imports System.ComponentModel
Imports Csla
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Contact
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Primitive
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable()> _
    Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), _
                                                  L As Csla.BusinessListBase(Of L, C), _
                                                  C As {ISalesTransactionLine, Core.Transaction.ICheckRules})
        Inherits CalvefenTransactionBase(Of T, L, C)
        Implements ISalesTransaction

#Region " General Properties "


        ''' <summary>
        ''' Both interface members map to this one property. The setter is private, so outside code
        ''' can replace the list's contents but not the list itself.
        ''' </summary>
        Public Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties, ISalesTransaction.ExtendedProperties
            Get
                Return GetProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty)
            End Get
            Private Set(value As ExtendedPropertyList)
                SetProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty, value)
            End Set
        End Property

        Public ReadOnly Property LinesExtendedProperties As ExtendedPropertyTemplateItemInfoList Implements ISalesTransaction.LinesExtendedProperties
            Get
                ' Loaded lazily on first read. LoadProperty is used so that loading does not mark
                ' the object dirty or run rules.
                If Not Me.FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    ' The lookup key is the TransactionType enum name with "Line" added, so
                    ' SalesInvoice gives "SalesInvoiceLine".
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(TransactionType), Me.TransactionType)), 0))
                End If

                Return GetProperty(Of ExtendedPropertyTemplateItemInfoList)(_LinesExtendedPropertiesProperty)
            End Get
        End Property


#End Region

#Region " Totals "

        Public ReadOnly Property Total As Decimal Implements ISalesTransaction.Total
            Get
                ' Sums the line totals in the transaction's currency, so an empty line list gives
                ' 0.
                Return Lines.Sum(Function(ln) ln.Total)

            End Get
        End Property

        Public ReadOnly Property BaseTotal As Decimal Implements ISalesTransaction.BaseTotal
            Get
                ' Converts to base currency by dividing by the exchange rate, then rounds to the
                ' base currency's decimals. Example: Total 10.01, rate 2, 2 decimals gives 5.005,
                ' which rounds away from zero to 5.01 (banker's rounding would give 5.00). A zero
                ' rate makes the decimal division throw DivideByZeroException.
                Return Math.Round((Me.Total / Me.ExchangeRate), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Sum of line tax in the transaction's currency, not rounded. It is not part of
        ''' ISalesTransaction.
        ''' </summary>
        Public ReadOnly Property Tax As Decimal
            Get
                Return (From ln In Lines Select lineTax = ln.Tax).Sum()
            End Get
        End Property

        Public ReadOnly Property BaseTax As Decimal Implements ISalesTransaction.BaseTax
            Get
                ' Rounds once, after summing. Example: two lines each with tax 0.005 at rate 1
                ' give 0.01. Rounding each line first would give 0.02.
                Return Math.Round((From ln In Lines Select ln.Tax).Sum() / Me.ExchangeRate, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region " Customer Details "

        ''' <summary>
        ''' The customer fields below are the transaction's own header copies. SetProperty marks the
        ''' object dirty and runs any rules on the property, which LoadProperty would not.
        ''' </summary>
        Public Property CustomerName As String Implements ISalesTransaction.CustomerName
            Get
                Return GetProperty(Of String)(_CustomerNameProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_CustomerNameProperty, value)
            End Set
        End Property

        Public Property Street As String Implements ISalesTransaction.Street
            Get
                Return GetProperty(Of String)(_StreetProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_StreetProperty, value)
            End Set
        End Property

        Public Property Suburb As String Implements ISalesTransaction.Suburb
            Get
                Return GetProperty(Of String)(_SuburbProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_SuburbProperty, value)
            End Set
        End Property

        Public Property State As String Implements ISalesTransaction.State
            Get
                Return GetProperty(Of String)(_StateProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_StateProperty, value)
            End Set
        End Property

        Public Property PostCode As String Implements ISalesTransaction.PostCode
            Get
                Return GetProperty(Of String)(_PostCodeProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_PostCodeProperty, value)
            End Set
        End Property

        Public Property Country As String Implements ISalesTransaction.Country
            Get
                Return GetProperty(Of String)(_CountryProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_CountryProperty, value)
            End Set
        End Property

        Public Property TaxNumber As String Implements ISalesTransaction.TaxNumber
            Get
                Return GetProperty(Of String)(_TaxNumberProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_TaxNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reads the linked CustomerDetails record, not the header Street or TaxNumber fields
        ''' above. The test depends on the database country.
        ''' </summary>
        Friend ReadOnly Property TaxInformationRequired As Boolean
            Get

                'incredibly complex statement evaluates if the phsical address or postal address
                'has a street AND if the tax number is filled
                If UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.AUS.Code Then
                    ' Australia: true only when the customer is Export or has no tax number, and
                    ' both its physical and postal street are empty. Example: an Export customer
                    ' with postal street filled gives False.
                    Return (CustomerDetails.TaxStatus = CustomerTaxStatus.Export OrElse String.IsNullOrEmpty(CustomerDetails.TaxNumber)) AndAlso _
                        (String.IsNullOrEmpty(Me.CustomerDetails.PhysicalAddress.Street) AndAlso String.IsNullOrEmpty(Me.CustomerDetails.PostalAddress.Street))
                ElseIf UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.NZL.Code Then
                    ' New Zealand: true when the customer name is empty or both streets are empty.
                    ' The tax number is not looked at.
                    Return String.IsNullOrEmpty(Me.CustomerDetails.Name) OrElse (String.IsNullOrEmpty(Me.CustomerDetails.PhysicalAddress.Street) AndAlso String.IsNullOrEmpty(Me.CustomerDetails.PostalAddress.Street))
                End If

                ' Any other database country never needs the information.
                Return False
            End Get
        End Property

#End Region

#Region " Pay and Process "

        ''' <summary>
        ''' Set only through LoadProperty by PayAndProcess and DoAfterProcess, so it never marks the
        ''' object dirty.
        ''' </summary>
        Public ReadOnly Property Receipt As Receipt
            Get
                Return GetProperty(Of Receipt)(_ReceiptProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, so it is reachable only through ISalesTransaction. ReadProperty reads the value
        ''' without a per-property authorization check.
        ''' </summary>
        Private ReadOnly Property ValidationOverridden As Boolean Implements ISalesTransaction.ValidationOverridden
            Get
                Return Me.ReadProperty(Of Boolean)(_ValidationOverriddenProperty)
            End Get
        End Property

        ''' <summary>
        ''' Setting this to True also lets invoices and credits be written after processing (see
        ''' AllowWriteAfterProcess). DoAfterProcess sets it back to False, so the override lasts for
        ''' one process.
        ''' </summary>
        Protected WriteOnly Property OverrideValidation As Boolean
            Set(value As Boolean)
                Me.SetProperty(Of Boolean)(_ValidationOverriddenProperty, value)
            End Set
        End Property

#End Region

#Region " Back to back ordering "

        ''' <summary>
        ''' Stays False unless EnableBackToBackOrdering loads the default into it.
        ''' </summary>
        Friend ReadOnly Property UsingBackToBackOrdering As Boolean Implements ISalesTransaction.UsingBackToBackOrdering
            Get
                Return Me.ReadProperty(Of Boolean)(_UsingBackToBackOrderingProperty)
            End Get
        End Property

        Private ReadOnly Property TransactionLines As ISalesTransactionLineList Implements ISalesTransaction.TransactionLines
            Get
                ' Gives Nothing when the list type L does not implement ISalesTransactionLineList.
                Return TryCast(Me.Lines, ISalesTransactionLineList)
            End Get
        End Property

#End Region

#Region "Line Pricing"
        ''' <summary>
        ''' RefreshCharges resets this to False before it reprices the lines.
        ''' </summary>
        Private ReadOnly Property PricedViaNewFrom As Boolean
            Get
                Return GetProperty(Of Boolean)(_PricedViaNewFromProperty)
            End Get
        End Property
#End Region

#Region " Write After Process "

        Protected Overrides ReadOnly Property AllowWriteAfterProcess As Boolean
            Get
                ' Only SalesInvoice and SalesCredit may be written after processing. Orders and
                ' all other types always return False.
                Select Case Me.TransactionType
                    Case Platform.Core.Enumerations.TransactionType.SalesInvoice, Platform.Core.Enumerations.TransactionType.SalesCredit
                        ' Either an active validation override or the stored flag is enough.
                        Return Me.ValidationOverridden OrElse GetProperty(Of Boolean)(_AllowWriteAfterProcessProperty)
                    Case Else
                        Return False
                End Select
            End Get
        End Property

#End Region

#Region " Head Office "

        ''' <summary>
        ''' A plain stored property. Setting it marks the transaction dirty.
        ''' </summary>
        Public Property HeadBranchOfficeSetting As HeadBranchOfficeSetting Implements ISalesTransaction.HeadBranchOfficeSetting
            Get
                Return GetProperty(Of HeadBranchOfficeSetting)(_HeadBranchOfficeSettingProperty)
            End Get
            Set(value As HeadBranchOfficeSetting)
                SetProperty(Of HeadBranchOfficeSetting)(_HeadBranchOfficeSettingProperty, value)
            End Set
        End Property

#End Region

#Region " Service Ledger Posting "
        ''' <summary>
        ''' The Is test matches the exact runtime type, so a type derived from SalesInvoice or
        ''' SalesCredit yields no postings. Only GL and IR lines post; other line types are skipped.
        ''' </summary>
        Protected NotOverridable Overrides ReadOnly Property ServiceLedgerPostings As IEnumerable(Of IPostSVTransactionLine)
            Get
                Dim postings As New List(Of IPostSVTransactionLine)

                ' Invoice lines put 0 in the first amount argument and the net amount in the
                ' second. Credits swap these two, so a credit mirrors an invoice.
                If Me.GetType Is GetType(SalesInvoice) Then
                    'GL
                    For Each lne As SVSalesInvoiceLine In Me.Lines.Where(Function(obj) obj.AccountType = SalesLineType.GL).Cast(Of SVSalesInvoiceLine)()
                        ' Every GL line on an invoice must be an SVSalesInvoiceLine, or the Cast
                        ' throws InvalidCastException during enumeration. The net amount is
                        ' BaseTotal minus BaseTax, so 110 with tax 10 posts 100.
                        postings.Add(SVPosting.NewRequestIncome(
                                            lne.Account,
                                            Me.Customer,
                                            lne.Id,
                                        0,
                                        (lne.BaseTotal - lne.BaseTax),
                                        lne.BaseCost,
                                        lne.Description,
                                        TransactionNumber,
                                        Reference,
                                        TransactionDate,
                                        TransactionType,
                                        Id,
                                        TransactionType, lne.Offsets))
                    Next

                    'Meter
                    For Each lne As SBSalesInvoiceLine In Me.Lines.Where(Function(obj) obj.AccountType = SalesLineType.IR).Cast(Of SBSalesInvoiceLine)()
                        ' Meter income postings carry the same details as GL postings, except the
                        ' line offsets.
                        postings.Add(SVPosting.NewMeterIncome(lne.Account,
                                            Me.Customer,
                                            lne.Id,
                                            0,
                                        (lne.BaseTotal - lne.BaseTax),
                                        lne.BaseCost,
                                        lne.Description,
                                        TransactionNumber,
                                        Reference,
                                        TransactionDate,
                                        TransactionType,
                                        Id,
                                        TransactionType))
                    Next
                End If


                ' The same two passes as for invoices, with SVSalesCreditLine and
                ' SBSalesCreditLine, and the net amount moved to the first amount argument.
                If Me.GetType Is GetType(SalesCredit) Then
                    'GL
                    For Each lne As SVSalesCreditLine In Me.Lines.Where(Function(obj) obj.AccountType = SalesLineType.GL).Cast(Of SVSalesCreditLine)()
                        postings.Add(SVPosting.NewRequestIncome(
                                            lne.Account,
                                            Me.Customer,
                                            lne.Id,
                                        lne.BaseTotal - lne.BaseTax,
                                        0,
                                        lne.BaseCost,
                                        lne.Description,
                                        TransactionNumber,
                                        Reference,
                                        TransactionDate,
                                        TransactionType,
                                        Id,
                                        TransactionType, lne.Offsets))
                    Next

                    'Meter
                    For Each lne As SBSalesCreditLine In Me.Lines.Where(Function(obj) obj.AccountType = SalesLineType.IR).Cast(Of SBSalesCreditLine)()
                        postings.Add(SVPosting.NewMeterIncome(lne.Account,
                                            Me.Customer,
                                            lne.Id,
                                        lne.BaseTotal - lne.BaseTax,
                                        0,
                                        lne.BaseCost,
                                        lne.Description,
                                        TransactionNumber,
                                        Reference,
                                        TransactionDate,
                                        TransactionType,
                                        Id,
                                        TransactionType))
                    Next
                End If

                ' Any other transaction type returns an empty list.
                Return postings
            End Get
        End Property
#End Region

#Region " Margining Calculations "

        ''' <summary>
        ''' Gives a margin percentage in base currency, rounded to 2 places.
        ''' </summary>
        Public ReadOnly Property SalesMargin As Decimal Implements ISalesTransaction.SalesMargin
            Get
                ' Users without margin access get 0, which looks the same as a real zero margin.
                If Not SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup Then Return 0

                Dim totalCost = 0D
                Dim totalSale = 0D

                For Each ln As ISalesTransactionLine In Me.Lines
                    ' GL and IR lines are left out, so only ordinary sales lines count toward the
                    ' margin.
                    If Not (ln.AccountType = SalesLineType.GL OrElse ln.AccountType = SalesLineType.IR) Then
                        totalCost += ln.BaseCost
                        totalSale += ln.BaseTotal - ln.BaseTax
                    End If
                Next

                ' Example: net sales 200 and cost 150 give (50 / 200) × 100 = 25.00. SafeDivide
                ' handles the division by totalSale, which is zero when no lines count.
                Return Math.Round(((totalSale - totalCost).SafeDivide(totalSale, 0) * 100), 2, MidpointRounding.AwayFromZero)

            End Get
        End Property

#End Region

#Region " Signatures "
        ''' <summary>
        ''' The signature bytes are stored as given, and setting them marks the transaction dirty.
        ''' </summary>
        Public Property Signature As Byte() Implements ISalesTransaction.Signature
            Get
                Return GetProperty(Of Byte())(_SignatureProperty)
            End Get
            Set(value As Byte())
                SetProperty(Of Byte())(_SignatureProperty, value)
            End Set
        End Property
#End Region

#Region " Delivery "

        ''' <summary>
        ''' The delivery method is kept as a plain integer code, with no check in this property.
        ''' </summary>
        Public Property DeliveryMethod As Integer Implements ISalesTransaction.DeliveryMethod
            Get
                Return GetProperty(Of Integer)(_DeliveryMethodProperty)
            End Get
            Set(value As Integer)
                SetProperty(Of Integer)(_DeliveryMethodProperty, value)
            End Set
        End Property

#End Region

#Region " Line Contact "

        ''' <summary>
        ''' Filters by the friendly form of each property name, so the names must match what
        ''' ToFriendlyName produces for the broken rule entries.
        ''' </summary>
        Public Overrides Function GetBrokenRuleInfo() As System.Collections.Generic.List(Of Platform.Validation.BrokenRuleInfo)
            'Need to ignore customer validation occuring at the header level here
            Return MyBase.GetBrokenRuleInfo().Where(Function(obj) Not obj.PropertyName.Equals("OrderCustomer".ToFriendlyName) AndAlso _
                         Not obj.PropertyName.Equals("DeliveryCustomer".ToFriendlyName) AndAlso _
                         Not obj.PropertyName.Equals("InvoiceCustomer".ToFriendlyName)).ToList
        End Function

#End Region

#Region " Additional Constructors "

        Public Sub EnableBackToBackOrdering()
            ' Loads the configured default rather than True, so the flag stays False when the
            ' default is off. LoadProperty does not mark the object dirty.
            LoadProperty(Of Boolean)(_UsingBackToBackOrderingProperty, Defaults.DR.BackToBackOrdering)
        End Sub

#End Region

#Region " Delivery Charge Processing "

        ''' <summary>
        ''' This should be called from the application layer when this transaction requires its inclusive lines to update 
        ''' themselves based on potential changes in the discount percentage.  Set the IsDirty to true at this point.
        ''' </summary>
        Public Sub RefreshCharges() Implements ISalesTransaction.RefreshCharges

            ' Clears the new-from pricing mark, since the charges are about to be recalculated.
            LoadProperty(Of Boolean)(_PricedViaNewFromProperty, False)
            ' Reruns the discount percentage rules before the lines reprice.
            CheckRules(_DiscountPercentageProperty)

            ' The current setting is saved so the Finally block can put it back exactly, even if
            ' it was already off.
            Dim pre = Me.Lines.RaiseListChangedEvents
            Try
                ' Turns off list events, so repricing many lines does not raise one ListChanged
                ' per line.
                Me.Lines.RaiseListChangedEvents = False
                ' Deposit lines are left out, so they keep their current charge.
                For Each ln As ISalesTransactionLine In From obj In Lines Where obj.AccountType <> SalesLineType.DP
                    ' Each line works out its own charge.
                    ln.RefreshCharge()
                Next

            Finally
                ' Runs even if a line throws, so list events are never left switched off.
                Me.Lines.RaiseListChangedEvents = pre
                ' A single change notice for Lines replaces the per-line events that were muted.
                Me.PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

#End Region

#Region " Pay and Process "

        ''' <summary>
        ''' Returns the processed transaction, cast back to this generic type. The checks run in
        ''' order: a non-null receipt, a supported type, then base currency.
        ''' </summary>
        Public Function PayAndProcess(receipt As Receipt) As SalesTransaction(Of T, L, C)

            If receipt Is Nothing Then
                ' A null receipt raises ArgumentOutOfRangeException rather than
                ' ArgumentNullException.
                Throw New ArgumentOutOfRangeException("Unable to process a null receipt")
            End If

            ' Only invoices, credits and orders can be paid and processed together.
            If Not (Me.TransactionType = Platform.Core.Enumerations.TransactionType.SalesInvoice OrElse _
               Me.TransactionType = Platform.Core.Enumerations.TransactionType.SalesCredit OrElse _
               Me.TransactionType = Platform.Core.Enumerations.TransactionType.SalesOrder) Then
                Throw New ArgumentOutOfRangeException(String.Format("Unable to process a pay and process transation for a {0}", Me.TransactionType.ToString("g").ToFriendlyName))
            End If

            ' The receipt must be in the base currency. Foreign-currency receipts are rejected
            ' before anything is stored.
            If Not receipt.CurrencyDetails.IsBaseCurrency Then
                Throw New ArgumentOutOfRangeException(String.Format("Unable to process a pay and process transaction against the {0} currency", receipt.CurrencyDetails.Code))
            End If

            ' Stored before processing so DoAfterProcess can find and process it.
            Me.LoadProperty(Of Receipt)(_ReceiptProperty, receipt)

            Try
                ' The cast through ITransaction reaches the Process method.
                Return DirectCast(DirectCast(Me, ITransaction).Process(), SalesTransaction(Of T, L, C))
            Catch ex As DataPortalException
                ' On a data portal failure the receipt is removed, so a later plain Process does
                ' not pick it up. Other exception types leave it attached.
                Me.LoadProperty(Of Receipt)(_ReceiptProperty, Nothing)
                ' Rethrows with the original stack trace.
                Throw
            End Try
        End Function

        ''' <summary>
        ''' ToList takes a snapshot before the lines are changed.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            Dim matls = Me.Materials.ToList

            matls.ForEach(Sub(obj)

                              'mark this material line as dirty - forces a process regardless
                              If Not obj.IsDirty Then
                                  ' Clean lines are marked dirty so the update writes every
                                  ' material line, changed or not.
                                  obj.MarkAsDirty()
                              End If
                          End Sub)

            Dim sales = Me.Lines.ToList
            sales.ForEach(Sub(obj)
                              'mark this sales line as dirty - forces a process regardless
                              If Not obj.IsDirty Then
                                  ' The same applies to sales lines, so every one is included in
                                  ' the save.
                                  obj.MarkAsDirty()
                              End If
                          End Sub)


            ' Runs the insert or update once every line has been marked dirty.
            Me.OnInsertUpdate(True)

        End Sub

        Protected Overrides Sub DoAfterProcess()
            ' The base step runs before the receipt is processed.
            MyBase.DoAfterProcess()
            If Me.Receipt IsNot Nothing Then
                ' Stores the receipt that Process returns, replacing the one passed to
                ' PayAndProcess.
                Me.LoadProperty(Of Receipt)(_ReceiptProperty, Me.Receipt.Process())
            End If

            ' Ends the one-time validation override once processing is done.
            Me.OverrideValidation = False
        End Sub

#End Region

#Region " Common Methods "

        ''' <summary>
        ''' Removes lines that were started but never given an account.
        ''' </summary>
        Public Overrides Sub ClearNewLines()
            ' Saves the event setting so the Finally block can restore it.
            Dim raise = Me.Lines.RaiseListChangedEvents
            Try
                Me.Lines.RaiseListChangedEvents = False
                ' The matches are copied with ToList first because removing from Lines while
                ' enumerating it would fail. A line is removed when it has no account.
                Call (From obj In Me.Lines Where obj.Account = 0 Select obj).ToList.ForEach(Sub(ln) Me.Lines.Remove(ln))
            Finally

                ' Restores the event setting even if a removal throws.
                Me.Lines.RaiseListChangedEvents = raise
                ' Raises one change notice for Lines after all removals.
                Me.PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

#End Region


    End Class
End Namespace
