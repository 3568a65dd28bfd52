' Models a delivery line whose account is a service request rather than a stock item. The
' request's details are looked up in a shared cache by the line's account. RefreshCharge turns the
' outstanding charges and costs into the line's charge and base unit cost. Rules and write locks
' keep the fields that come from the account consistent. The data portal child methods set the SV
' line type and pass loading and saving to the base class.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Debtors.Transaction.Base
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Debtors.Transaction

    ''' <summary>
    ''' Model of a Service Request related detail account based sales delivery line
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SVSalesDeliveryLine

        Inherits SalesDeliveryLine
        Implements IServiceRequestDetail


        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' The cache is read on every access and keyed by the base Account value, so
                ' changing the account changes which request's details come back.
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(MyBase.Account)
            End Get
        End Property

        Protected Overrides Sub RefreshCharge()
            ' When the request details are not valid, the previous charge and cost are left as
            ' they were.
            If ServiceRequestDetails.IsValid Then
                ' Outstanding charges are converted with the customer group's currency buy rate:
                ' 200 outstanding at a rate of 1.5 gives an exclusive charge of 300.
                ChargeExclusive = ServiceRequestDetails.OutstandingCharges * MyBase.CustomerDetails.Group.Currency.BuyRate

                ' Spreads outstanding costs over the quantity through SafeDivide, then rounds to
                ' four places with midpoints away from zero: costs of 100 over a quantity of 3
                ' give 33.3333.
                LoadProperty(_BaseUnitCostProperty, Decimal.Round(ServiceRequestDetails.OutstandingCosts.SafeDivide(Quantity), 4, MidpointRounding.AwayFromZero))
            End If
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure cannot be written on this line type; any other property
            ' is decided by the base class.
            If propertyName.Equals(_LocationProperty.Name) OrElse
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Priority 0 orders this rule ahead of the priority 1 rules, so the service
                ' request is validated before its related properties are updated.
                .AddRule(AddressOf ValidateServiceRequest, _AccountProperty, 0)
                .AddRule(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 1)

                ' A change to either unit charge or to the tax code recomputes the unit cost.
                .AddRule(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
                .AddRule(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
                .AddRule(AddressOf UpdateUnitCost, _TaxCodeProperty, 1)

                .AddRule(AddressOf QuantityCannotExceedOne, _QuantityOrderProperty)

            End With

        End Sub

        Protected Sub New()
            'required for the data portal
        End Sub

        Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As SVSalesDeliveryLine
            Return DataPortal.FetchChild(Of SVSalesDeliveryLine)(edr, Core.Enumerations.SalesLineType.SV, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As SVSalesDeliveryLine
            Return DataPortal.CreateChild(Of SVSalesDeliveryLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(source As ISalesTransactionLine) As SVSalesDeliveryLine
            Return DataPortal.CreateChild(Of SVSalesDeliveryLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            ' Sets the line type before base initialisation, matching the type that GetObject
            ' passes on fetch.
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.SV)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.SV)

            ' Copies the delivered and ordered quantities from the source before the base create
            ' runs; the invoiced quantity is not copied here.
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, AccountType As Core.Enumerations.SalesLineType, currencyDetails As Common.CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As SalesDelivery, isPosted As Boolean)
            ' Insert and update share one save path and pass the posted flag through.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As SalesDelivery, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As SalesDelivery, isPosted As Boolean)
            ' The posted flag is accepted but not passed on; deletion only uses the parent.
            OnDeleteSelf(parent)
        End Sub

    End Class

End Namespace
