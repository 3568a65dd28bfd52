' Models an order line whose account is a service request. Request details come from a shared
' cache keyed by the account. RefreshCharge converts the outstanding charges with the customer's
' currency rate and spreads the outstanding costs over the quantity. Rules validate the account
' before related properties are updated. Unlike the delivery and invoice lines, this line
' registers no unit cost rules, copies only the ordered quantity on create, and saves without a
' posted flag.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Debtors.Transaction.Base
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Debtors.Transaction


    ''' <summary>
    ''' Model of a service request related detail account based sales order line
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SVSalesOrderLine

        Inherits SalesOrderLine
        Implements IServiceRequestDetail


        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' The cache is read on each access and keyed by the current Account.
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(MyBase.Account)
            End Get
        End Property

        Protected Overrides Sub RefreshCharge()
            ' When the details are not valid, the charge and the base unit cost stay unchanged.
            If ServiceRequestDetails.IsValid Then
                ' Converts at the customer group's currency buy rate: 80 outstanding at a rate of
                ' 2 gives an exclusive charge of 160.
                ChargeExclusive = ServiceRequestDetails.OutstandingCharges * MyBase.CustomerDetails.Group.Currency.BuyRate

                ' Outstanding costs divided by the quantity through SafeDivide, rounded to four
                ' places with midpoints away from zero: 10 over 3 gives 3.3333.
                LoadProperty(_BaseUnitCostProperty, Decimal.Round(ServiceRequestDetails.OutstandingCosts.SafeDivide(Quantity), 4, MidpointRounding.AwayFromZero))
            End If
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure cannot be written here; other properties go to the base
            ' class.
            If propertyName.Equals(_LocationProperty.Name) OrElse
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' No priority is given here, while the update rule below is set explicitly to
                ' priority 1.
                .AddRule(AddressOf ValidateServiceRequest, _AccountProperty)
                .AddRule(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 1)

                ' Uses the overload typed to this class and runs when the ordered quantity
                ' changes.
                .AddRule(Of SVSalesOrderLine)(AddressOf QuantityCannotExceedOne, _QuantityOrderProperty)

            End With

        End Sub

        Protected Sub New()
            'required for the data portal
        End Sub

        Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As SVSalesOrderLine
            Return DataPortal.FetchChild(Of SVSalesOrderLine)(edr, Core.Enumerations.SalesLineType.SV, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As SVSalesOrderLine
            Return DataPortal.CreateChild(Of SVSalesOrderLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(source As ISalesTransactionLine) As SVSalesOrderLine
            Return DataPortal.CreateChild(Of SVSalesOrderLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.SV)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.SV)

            ' Only the ordered quantity is copied from the source before the base create runs.
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, AccountType As Core.Enumerations.SalesLineType, currencyDetails As Common.CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As SalesOrder)
            ' Insert and update share one save path, and no posted flag is involved.
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(parent As SalesOrder)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As SalesOrder)
            OnDeleteSelf(parent)
        End Sub

    End Class

End Namespace
