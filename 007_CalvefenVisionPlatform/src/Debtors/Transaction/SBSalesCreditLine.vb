' Represents a service-billing line on a sales credit, where Account holds a meter billing line
' and Account2 the service item it bills. The charge comes from the meter billing's actual charge
' converted at the customer's currency rate. Location and unit of measure cannot be edited, and
' back orders are held at zero. Credit and return quantities are constrained so that a line can
' only reverse an earlier invoice in full.
Imports Calvefen.Vision.Platform.Common
Imports Csla.Rules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors.Enumerations
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Debtors.Transaction
  <Serializable()>
  Public NotInheritable Class SBSalesCreditLine
    Inherits SalesCreditLine
    Implements IMeterBillingDetail

#Region " Business Properties & Methods "

    Public ReadOnly Property ServiceItemDetails() As ServiceItemDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of ServiceItemDetailInfo)(Me.Account2)
      End Get
    End Property

    Public ReadOnly Property MeterBillingDetails() As MeterBillingLineDetailInfo Implements IMeterBillingDetail.MeterBillingDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of MeterBillingLineDetailInfo)(Me.Account)
      End Get
    End Property

    ''' <summary>
    ''' Set the charge based on the customers currency
    ''' </summary>
    Protected Overrides Sub RefreshCharge()
      ' The charge is set only when the meter billing detail is valid. For example, an actual
      ' charge of 100 at a buy rate of 1.5 gives an exclusive charge of 150.
      If Me.MeterBillingDetails.IsValid Then
        Me.ChargeExclusive = Me.MeterBillingDetails.ActualCharge * Me.CustomerDetails.Group.Currency.BuyRate
      End If
    End Sub

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Location and unit of measure are fixed for these lines; every other property defers to the
    ''' base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Select Case propertyName
        Case _LocationProperty.Name, _UnitOfMeasureProperty.Name

          Return False

        Case Else
          Return MyBase.CanWriteProperty(propertyName)
      End Select
    End Function

    ''' <summary>
    ''' For Account, the priority-1 rule that fills meter-billing values runs before the priority-2
    ''' validation of the meter billing.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(AddressOf ValidateServiceItem, _Account2Property)
      ValidationRules.AddRule(AddressOf ValidateMeterBilling, _AccountProperty, 2)
      ValidationRules.AddRule(AddressOf UpdateMeterBillingRelatedProperties, _AccountProperty, 1)
      ValidationRules.AddRule(AddressOf PreventBackOrder, _QuantityBackOrderProperty, 10)
      ValidationRules.AddRule(AddressOf AllowCreditFromInvoiceOnly, _QuantityReturnProperty)
      ValidationRules.AddRule(AddressOf AllowCreditFromInvoiceOnly, _QuantityCreditProperty)
    End Sub

    ''' <summary>
    ''' With no root parent, the rule passes. If the source document is not a sales invoice, the
    ''' credit and return quantities must both be zero. If it is a sales invoice, credit must equal
    ''' invoiced and return must equal delivered: invoiced 1 and delivered 1 require credit 1 and
    ''' return 1.
    ''' </summary>
    Private Shared Function AllowCreditFromInvoiceOnly(target As SBSalesCreditLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing Then Return True

      If target.SourceDocumentType <> GetType(SalesInvoice).Name _
        AndAlso (target.QuantityCredit <> Decimal.Zero OrElse target.QuantityReturn <> Decimal.Zero) Then
        e.Description = "Service billing lines should be set to a quantity of 0"
        Return False
      End If

      If target.SourceDocumentType = GetType(SalesInvoice).Name _
        AndAlso (target.QuantityCredit <> target.QuantityInvoiced OrElse target.QuantityReturn <> target.QuantityDelivered) Then
        e.Description = "Service billing lines can only be credit to reverse a previously processed invoice."
        Return False
      End If

      Return True
    End Function

    Protected Shared Function PreventBackOrder(target As SBSalesCreditLine, e As Csla.Validation.RuleArgs) As Boolean
      ' LoadProperty clears the back order without running rules again, so this rule does not
      ' retrigger itself.
      target.LoadProperty(_QuantityBackOrderProperty, Decimal.Zero)
      Return True
    End Function

#End Region

#Region " Construction "

    Protected Sub New()
    End Sub

#End Region

#Region " Data Access "

    Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SBSalesCreditLine
      Return Csla.DataPortal.FetchChild(Of SBSalesCreditLine)(edr,
                                                              SalesLineType.SB, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As SBSalesCreditLine
      Return Csla.DataPortal.CreateChild(Of SBSalesCreditLine) _
                                 (New Object() {})
    End Function

    Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As SBSalesCreditLine
      Return Csla.DataPortal.CreateChild(Of SBSalesCreditLine) _
                                 (New Object() {source})
    End Function

    Private Overloads Sub Child_Create()
      Me.LoadProperty(_AccountTypeProperty, SalesLineType.SB)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(source As ISalesTransactionLine)
      Me.LoadProperty(_AccountTypeProperty, SalesLineType.SB)

      ' Service billing lines start as one unit invoiced, delivered and ordered before the base
      ' class copies from the source.
      Me.LoadProperty(_QuantityInvoiceProperty, Decimal.One)
      Me.LoadProperty(_QuantityDeliverProperty, Decimal.One)
      Me.LoadProperty(_QuantityOrderProperty, Decimal.One)

      MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
      Me.OnFetch(edr, AccountType, currencyDetails)
      ' Account2 is not read from the reader. It is derived from the fetched meter billing's
      ' service item, so OnFetch must already have loaded Account.
      Me.LoadProperty(_Account2Property, MeterBillingDetails.ServiceItem.Id)
    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As SalesCredit, isPosted As Boolean)
      Me.OnInsertUpdate(parent, isPosted)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As SalesCredit, isPosted As Boolean)
      Me.OnInsertUpdate(parent, isPosted)
    End Sub

    Private Overloads Sub Child_DeleteSelf(parent As SalesCredit, isPosted As Boolean)
      Me.OnDeleteSelf(parent)
    End Sub

#End Region

  End Class
End Namespace
