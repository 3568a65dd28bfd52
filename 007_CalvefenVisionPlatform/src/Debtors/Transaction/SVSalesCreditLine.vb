' Models an SV-type sales credit line that points at a service request, whose details come from a
' shared cache keyed by the line's Account. On a credit sourced from a sales invoice, processing
' gives that request's offsets to the first positive-quantity line for the request, and that
' line's base unit cost is derived from them. Every other line gets an empty offset list and zero
' cost. Location and unit of measure cannot be written, and the data-portal handlers set the line
' type to SV before delegating persistence to the base routines.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Service
Imports System.Linq
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class SVSalesCreditLine
        Inherits SalesCreditLine
        Implements IServiceRequestDetail

#Region " Business Properties & Methods "

#Region " Service Request Info "

        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Account)
            End Get
        End Property

#End Region

#Region " Offset "

        ''' <summary>
        ''' Offset list for service request Line
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _OffsetsProperty As PropertyInfo(Of ServiceOffsetList) = RegisterProperty(Of ServiceOffsetList)(GetType(SVSalesCreditLine), New PropertyInfo(Of ServiceOffsetList)("Offsets"))
        ''' <summary>
        ''' Read-only; within this class Offsets is set only by DoProcess through LoadProperty.
        ''' </summary>
        Public ReadOnly Property Offsets() As ServiceOffsetList
            Get
                Return GetProperty(_OffsetsProperty)
            End Get
        End Property

#End Region

#Region " Common "

        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            'Confirm Selection of original line
            If SourceDocumentType = GetType(SalesInvoice).Name AndAlso Me.Quantity > 0 AndAlso Me.Equals(RootParent.Lines.Cast(Of ISalesTransactionLine)().FirstOrDefault(Function(o) o.AccountType = SalesLineType.SV AndAlso o.Account = Me.Account AndAlso o.Quantity > 0)) Then
                ' Offsets are requested for this service request and source invoice. The factor
                ' comes from QuantityCredit.SafeDivide(QuantityInvoiced, 1D), made non-negative by
                ' Math.Abs.
                LoadProperty(_OffsetsProperty, ServiceOffsetList.GetList(Me.Account, Me.SourceDocumentId, Math.Abs(QuantityCredit.SafeDivide(QuantityInvoiced, 1D))))
                ' Base unit cost spreads the offset total across the quantity; for example,
                ' offsets summing 300 over a Quantity of 2 give 150. The Quantity > 0 check above
                ' keeps the divisor non-zero.
                LoadProperty(_BaseUnitCostProperty, Offsets.Sum(Function(o) o.Amount) / Quantity)
                Exit Sub
            End If

            ' Every other case resets to an empty list and zero cost, which clears anything loaded
            ' by an earlier processing pass.
            LoadProperty(_OffsetsProperty, ServiceOffsetList.NewList())
            LoadProperty(_BaseUnitCostProperty, 0D)
        End Sub

        ''' <summary>
        ''' Overridden with no action, so the base charge refresh does nothing for this line type.
        ''' </summary>
        Protected Overrides Sub RefreshCharge()

        End Sub

#End Region

#End Region

#Region " Validation "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and UnitOfMeasure are never writable here; every other property falls back
            ' to the base check.
            If propertyName.Equals(_LocationProperty.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' ValidateServiceRequest runs at priority 0, before the priority-1 update of
            ' service-request-related properties.
            ValidationRules.AddRule(Of SVSalesCreditLine)(AddressOf ValidateServiceRequest, _AccountProperty, 0)
            ValidationRules.AddRule(Of SVSalesCreditLine)(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 1)

            ' The same quantity check is attached to the back-order, return and credit quantities.
            ValidationRules.AddRule(Of SVSalesCreditLine)(AddressOf ValidateQuantity, _QuantityBackOrderProperty)
            ValidationRules.AddRule(Of SVSalesCreditLine)(AddressOf ValidateQuantity, _QuantityReturnProperty)
            ValidationRules.AddRule(Of SVSalesCreditLine)(AddressOf ValidateQuantity, _QuantityCreditProperty)
        End Sub

#End Region

#Region " Common "

#Region " Constructors "

        Protected Sub New()
            ' required by MobileFormatter
        End Sub

#End Region

#Region " Data Access "

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SVSalesCreditLine
            Return DataPortal.FetchChild(Of SVSalesCreditLine)(edr, SalesLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SVSalesCreditLine
            Return DataPortal.CreateChild(Of SVSalesCreditLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As SVSalesCreditLine
            Return DataPortal.CreateChild(Of SVSalesCreditLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.SV)

            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.SV)
            ' Only the invoice, delivery and order quantities are copied from the source before
            ' the base create runs.
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            ' For this line type, Account is read from the ServiceRequestId column and loaded
            ' before the shared OnFetch runs.
            LoadProperty(_AccountProperty, edr.GetInteger("ServiceRequestId"))
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As SalesCredit, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As SalesCredit, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As SalesCredit, isPosted As Boolean)
            ' As with insert and update, the parent credit is passed on but isPosted is not used
            ' by the delete.
            OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

    End Class

End Namespace
