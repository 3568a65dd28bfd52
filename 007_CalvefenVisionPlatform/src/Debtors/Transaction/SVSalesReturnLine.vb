' Defines the return line for service-request (SV) lines, built on the general sales return line.
' Creation, fetch and save run through CSLA's child data portal, whose Child_ methods set the SV
' line type and then hand off to shared routines in the base class. Service request details come
' from a shared cache keyed by the line's Account. Business rules added here check that account
' and limit back-order and return quantities. Location and unit of measure cannot be written, and
' charge refresh does nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class SVSalesReturnLine
        Inherits SalesReturnLine
        Implements IServiceRequestDetail

#Region " Properties "

        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' Looked up on every read rather than stored, so the result follows the current
                ' Account value.
                Return Core.DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Account)
            End Get
        End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Methods "

#End Region

#Region " Factory Methods "

        Protected Overrides Sub RefreshCharge()
            ' Overrides the base refresh with an empty body, so no charge recalculation runs for
            ' these lines.
            Exit Sub
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location and unit of measure are read-only here whatever the base would allow; any
            ' other property defers to the base check.
            If propertyName.Equals(_LocationProperty.Name) OrElse
                    propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            Else

                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Priority 0 puts the service request check ahead of the priority 1 rule that updates
            ' related properties when Account changes.
            ValidationRules.AddRule(Of SVSalesReturnLine)(AddressOf ValidateServiceRequest, _AccountProperty, 0)
            ValidationRules.AddRule(Of SVSalesReturnLine)(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 1)
            ' The same limit is attached to both back-order and return quantities, so a change to
            ' either one is checked.
            ValidationRules.AddRule(Of SVSalesReturnLine)(AddressOf QuantityCannotExceedOne, _QuantityBackOrderProperty)
            ValidationRules.AddRule(Of SVSalesReturnLine)(AddressOf QuantityCannotExceedOne, _QuantityReturnProperty)
        End Sub

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Friend Shared Shadows Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SVSalesReturnLine
            ' Passes SV as the line type, so the row is loaded as a service line.
            Return DataPortal.FetchChild(Of SVSalesReturnLine)(edr, SalesLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Shadows Function NewObject() As SVSalesReturnLine
            Return DataPortal.CreateChild(Of SVSalesReturnLine)()
        End Function

        Protected Friend Shared Shadows Function NewObject(source As ISalesTransactionLine) As SVSalesReturnLine
            Return DataPortal.CreateChild(Of SVSalesReturnLine)(source)
        End Function

        ''' <summary>
        ''' LoadProperty sets the SV type without running rules, before the base create applies its
        ''' defaults.
        ''' </summary>
        Private Shadows Sub Child_Create()
            '-- Set defaults
            LoadProperty(_AccountTypeProperty, SalesLineType.SV)

            MyBase.Child_Create()
        End Sub

        Private Shadows Sub Child_Create(source As ISalesTransactionLine)
            '-- Set defaults
            LoadProperty(_AccountTypeProperty, SalesLineType.SV)
            ' Delivered and ordered quantities are copied from the source line before the base
            ' create receives that same source.
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            MyBase.Child_Create(source)
        End Sub

        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Shadows Sub Child_Insert(parent As SalesReturn, isPosted As Boolean)
            ' Insert and update share one routine, and isPosted is passed through to it.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Shadows Sub Child_Update(parent As SalesReturn, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Shadows Sub Child_DeleteSelf(parent As SalesReturn, isPosted As Boolean)
            ' Only the parent is passed on.
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
