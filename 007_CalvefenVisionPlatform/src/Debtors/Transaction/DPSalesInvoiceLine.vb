' Models a deposit line on a sales invoice, built on SalesInvoiceLine and created, fetched and
' saved through the CSLA child data portal. Creation loads fixed defaults: account type DP, the
' description "Deposit Line", an order quantity of -1 and zero invoice and deliver quantities.
' CanWriteProperty and ValidDepositQuantity both branch on SourceOrderLineId, separating lines
' that come from an order line from stand-alone lines. When a fetched line has no account, a rule
' fills the account and tax code from the customer group's deposit control and then re-runs the
' rules for those properties. Saving and deleting go through the base OnInsertUpdate and
' OnDeleteSelf.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Debtors.Transaction.CreditCard

Namespace Debtors.Transaction

    ''' <summary>
    ''' Sales Invoice line representing a Deposit
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DPSalesInvoiceLine
        Inherits SalesInvoiceLine

        ''' <summary>
        ''' The setter is empty, so assigning Account through this property changes nothing. The
        ''' value only moves through LoadProperty, as in UpdateDPRelatedProperties.
        ''' </summary>
        Public Overrides Property Account() As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(value As Integer)

            End Set
        End Property

        ''' <summary>
        ''' Returns True, which fits the -1 order quantity that both Child_Create overloads load.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Location, unit of measure, account and discount are always read-only. For a line with
        ''' SourceOrderLineId 42, QuantityInvoice falls through to the base check, while
        ''' UnitChargeExclusive returns False. For a stand-alone line (id 0) the reverse holds.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._LocationProperty.Name) Then Return False
            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._UnitOfMeasureProperty.Name) Then Return False
            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._AccountProperty.Name) Then Return False
            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._DiscountPercentageProperty.Name) Then Return False
            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty.Name) OrElse
               propertyName.Equals(SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty.Name) Then
                If (SourceOrderLineId = 0) Then Return False
            End If

            ' Contains is a substring test, so every property whose name includes "Charge" or
            ' "Tax" is covered, TaxCode included.
            If propertyName.Equals(SalesLine(Of SalesInvoiceLine)._QuantityOrderProperty.Name) OrElse
               propertyName.Contains("Charge") OrElse propertyName.Contains("Tax") Then
                If (SourceOrderLineId <> 0) Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' A new line's invoice and deliver quantities become whatever is still outstanding after
        ''' the base update. For example, ordered 10 and net invoiced 4 gives an invoice quantity of
        ''' 6.
        ''' </summary>
        Protected Overrides Sub UpdateTransactedQuantities(source As ISalesTransactionLine)

            MyBase.UpdateTransactedQuantities(source)

            If IsNew Then
                LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty, QuantityOrdered - QuantityNetInvoiced)
                LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty, QuantityOrdered - QuantityNetDelivered)
            End If

        End Sub

        ''' <summary>
        ''' CSLA runs lower priorities first, so UpdateDPRelatedProperties (-5) fills the account
        ''' before ValidateGLAccount (0) checks it. Unit cost, maximum quantity and deposit tax code
        ''' rules then run at priority 1.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
            (AddressOf SalesLine(Of SalesInvoiceLine).ValidateGLAccount, SalesLine(Of SalesInvoiceLine)._AccountProperty, 0)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
               (AddressOf UpdateDPRelatedProperties, SalesLine(Of SalesInvoiceLine)._AccountProperty, -5)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
                (AddressOf SalesLine(Of SalesInvoiceLine).UpdateUnitCost, SalesLine(Of SalesInvoiceLine)._UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
                (AddressOf SalesLine(Of SalesInvoiceLine).UpdateUnitCost, SalesLine(Of SalesInvoiceLine)._UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
                (AddressOf SalesLine(Of SalesInvoiceLine).UpdateUnitCost, SalesLine(Of SalesInvoiceLine)._TaxCodeProperty, 1)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
              (AddressOf SalesLine(Of SalesInvoiceLine).MaximumQuantity, SalesLine(Of SalesInvoiceLine)._QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
              (AddressOf SalesLine(Of SalesInvoiceLine).MaximumQuantity, SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty, 1)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
              (AddressOf SalesLine(Of SalesInvoiceLine).MaximumQuantity, SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty, 1)
            ' The same quantity check is attached to order, invoice and deliver quantities, so
            ' editing any one of them re-evaluates it.
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
          (AddressOf ValidDepositQuantity, SalesLine(Of SalesInvoiceLine)._QuantityOrderProperty)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
              (AddressOf ValidDepositQuantity, SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
              (AddressOf ValidDepositQuantity, SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty)
            ValidationRules.AddRule(Of DPSalesInvoiceLine) _
                 (AddressOf SalesLine(Of SalesInvoiceLine).ValidDepositTaxCode, SalesLine(Of SalesInvoiceLine)._TaxCodeProperty, 1)
        End Sub

        ''' <summary>
        ''' Always returns True, so it never marks the line invalid. It only acts during fetch and
        ''' only when the account is still 0. BypassPropertyChecks keeps the LoadProperty calls from
        ''' firing rules. Once a non-zero deposit account is known, the account and tax code rules
        ''' are run explicitly as property changes. The tax code is replaced only if it is 0, and if
        ''' the deposit control Id is itself 0, no rules are rechecked.
        ''' </summary>
        Protected Shared Function UpdateDPRelatedProperties(target As DPSalesInvoiceLine, e As RuleArgs) As Boolean

            ' Without a root parent there are no customer details to read the deposit control
            ' from.
            If target.RootParent Is Nothing Then Return True
            If target.RuleState = ValidationRuleState.OnFetch AndAlso (target.Account = 0) Then
                Using target.BypassPropertyChecks
                    Dim DepositInfo = target.RootParent.CustomerDetails.Group.DepositControl
                    target.LoadProperty(SalesLine(Of SalesInvoiceLine)._AccountProperty, DepositInfo.Id)
                    If target.TaxCode = 0 Then target.LoadProperty(SalesLine(Of SalesInvoiceLine)._TaxCodeProperty, DepositInfo.TaxCodeId)
                    If target.Account <> 0 Then

                        target.CheckRules(ValidationRuleState.PropertyHasChanged, SalesLine(Of SalesInvoiceLine)._AccountProperty)
                        target.CheckRules(ValidationRuleState.PropertyHasChanged, SalesLine(Of SalesInvoiceLine)._TaxCodeProperty)
                    End If
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' Fails only for a stand-alone line (SourceOrderLineId 0) with a positive order quantity.
        ''' The default -1 passes, but changing it to 2 fails with the message below.
        ''' </summary>
        Protected Shared Function ValidDepositQuantity(target As DPSalesInvoiceLine, e As RuleArgs) As Boolean

            If (target.SourceOrderLineId = 0) AndAlso (target.QuantityOrder > 0) Then
                e.Description = "Desposit corrections cannot be done on a sales invoice"
                Return False
            End If
            Return True
        End Function

#Region " Constructor "

        Protected Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

            ''' <summary>
            ''' Passes SalesLineType.DP through to Child_Fetch as the account type.
            ''' </summary>
            Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As DPSalesInvoiceLine
        Return DataPortal.FetchChild(Of DPSalesInvoiceLine)(edr, SalesLineType.DP, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As DPSalesInvoiceLine
        Return DataPortal.CreateChild(Of DPSalesInvoiceLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As DPSalesInvoiceLine
        Return DataPortal.CreateChild(Of DPSalesInvoiceLine)(source)
    End Function

#End Region

#Region " Data Access Portal "

    ''' <summary>
    ''' Account type and description are loaded before the base call. The three quantities are
    ''' loaded after it, so these values are the ones left once creation finishes.
    ''' </summary>
    Private Shadows Sub Child_Create()
        LoadProperty(SalesLine(Of SalesInvoiceLine)._AccountTypeProperty, SalesLineType.DP)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._DescriptionProperty, "Deposit Line")
        MyBase.Child_Create()
        LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty, 0D)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty, 0D)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityOrderProperty, -1D)
    End Sub

    ''' <summary>
    ''' Unlike the parameterless overload, all defaults are loaded before
    ''' MyBase.Child_Create(source), so any of these values the base loads from source replaces
    ''' them.
    ''' </summary>
    Private Shadows Sub Child_Create(ByVal source As ISalesTransactionLine)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._AccountTypeProperty, SalesLineType.DP)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityInvoiceProperty, 0D)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityDeliverProperty, 0D)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._QuantityOrderProperty, -1D)
        LoadProperty(SalesLine(Of SalesInvoiceLine)._DescriptionProperty, "Deposit Line")
        MyBase.Child_Create(source)
    End Sub

    Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                    AccountType As SalesLineType,
                                    currencyDetails As CurrencyDetailInfo)
        OnFetch(edr, AccountType, currencyDetails)
    End Sub

    Private Sub Child_Insert(parent As SalesInvoice, isPosted As Boolean)
        OnInsertUpdate(parent, isPosted)
    End Sub

    Private Sub Child_Update(parent As SalesInvoice, isPosted As Boolean)
        OnInsertUpdate(parent, isPosted)
    End Sub

    ''' <summary>
    ''' isPosted is accepted to match the insert and update signatures, but only the parent is
    ''' passed on.
    ''' </summary>
    Private Sub Child_DeleteSelf(parent As SalesInvoice, isPosted As Boolean)
        OnDeleteSelf(parent)
    End Sub

#End Region


End Class

End Namespace
