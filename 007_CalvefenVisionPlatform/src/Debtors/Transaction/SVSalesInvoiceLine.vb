' Models an invoice line whose account is a service request, and costs it from the service offsets
' raised against that request. After the base processing, DoProcess loads the offsets and spreads
' their total over the quantity. It does this only on the first line in the root parent with the
' same account and a positive quantity, so the offsets are costed once. Request details come from
' a shared cache keyed by the account, and rules react to changes in the account and the charges.
' The data portal child methods set the SV line type and pass loading and saving to the base
' class.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Debtors.Transaction.Base
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Debtors.Transaction

    ''' <summary>
    ''' Model of a account based sales invoice line related to a service request
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SVSalesInvoiceLine

        Inherits SalesInvoiceLine
        Implements IServiceRequestDetail

        ' Represents collection of service offsets
        Private Shared ReadOnly _OffsetsProperty As PropertyInfo(Of ServiceOffsetList) = RegisterProperty(Of ServiceOffsetList)(GetType(SVSalesInvoiceLine), New PropertyInfo(Of ServiceOffsetList)("Offsets"))

        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' The cache is read on each access and keyed by the current Account, so the
                ' details follow any change of account.
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(MyBase.Account)
            End Get
        End Property

        Public ReadOnly Property Offsets As ServiceOffsetList
            Get
                ' DoProcess fills this property with either the account's offsets or an empty
                ' list.
                Return GetProperty(_OffsetsProperty)
            End Get
        End Property

        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            ' Load any service offsets raised for this account and spread them over the base unit cost
            If Quantity > 0 AndAlso Equals(RootParent.Lines.Cast(Of ISalesTransactionLine).
                FirstOrDefault(Function(o) o.AccountType = Core.Enumerations.SalesLineType.SV AndAlso o.Account = Account AndAlso o.Quantity > 0)) Then

                ' Reached only when the quantity is positive and this line equals the first SV
                ' line in the root parent that has the same account and a positive quantity; later
                ' lines for that account go to the other branch.
                LoadProperty(_OffsetsProperty, ServiceOffsetList.GetList(MyBase.Account))

                ' Offset amounts are summed and divided by the quantity without rounding: offsets
                ' of 50 and 70 over a quantity of 4 give a base unit cost of 30. The positive
                ' quantity check keeps the divisor above zero.
                LoadProperty(_BaseUnitCostProperty, Offsets.Sum(Function(o) o.Amount) / Quantity)
            Else
                ' Duplicate lines and lines with zero quantity get an empty offset list and a zero
                ' cost, so each account's offsets add cost only once per invoice.
                LoadProperty(_OffsetsProperty, ServiceOffsetList.NewList)
                LoadProperty(_BaseUnitCostProperty, 0D)
            End If

        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure cannot be written for service request lines; all other
            ' properties are left to the base class.
            If propertyName.Equals(_LocationProperty.Name) OrElse
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Priority 0 puts the service request check ahead of the priority 1 update of
                ' related properties.
                .AddRule(AddressOf ValidateServiceRequest, _AccountProperty, 0)
                .AddRule(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 1)

                ' Changing either unit charge or the tax code recomputes the unit cost.
                .AddRule(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
                .AddRule(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
                .AddRule(AddressOf UpdateUnitCost, _TaxCodeProperty, 1)

                .AddRule(AddressOf QuantityCannotExceedOne, _QuantityOrderProperty)

            End With

        End Sub

        Protected Sub New()
            'required for the data portal
        End Sub

        Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As SVSalesInvoiceLine
            Return DataPortal.FetchChild(Of SVSalesInvoiceLine)(edr, Core.Enumerations.SalesLineType.SV, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As SVSalesInvoiceLine
            Return DataPortal.CreateChild(Of SVSalesInvoiceLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(source As ISalesTransactionLine) As SVSalesInvoiceLine
            Return DataPortal.CreateChild(Of SVSalesInvoiceLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            ' The SV line type is set before base initialisation, which is the same type that
            ' GetObject passes on fetch.
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.SV)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.SV)

            ' Copies all three quantities (invoiced, delivered and ordered) from the source before
            ' the base create runs.
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, AccountType As Core.Enumerations.SalesLineType, currencyDetails As Common.CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As SalesInvoice, isPosted As Boolean)
            ' Insert and update share one save path and pass the posted flag through.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As SalesInvoice, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As SalesInvoice, isPosted As Boolean)
            ' The posted flag is accepted but not passed on; only the parent is needed to delete.
            OnDeleteSelf(parent)
        End Sub

    End Class

End Namespace
