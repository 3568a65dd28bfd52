' Defines the general-ledger form of a sales delivery line, which is tied to a GL account whose
' details come from a shared cache keyed by that account. It blocks writes to location and unit of
' measure. It adds an account check, followed by rules that run when the account, either charge
' form or the tax code changes. It is created, fetched and saved only as a child object through
' the data portal, and hands the work to base-class helpers such as OnFetch, OnInsertUpdate and
' OnDeleteSelf.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Server
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction

Namespace Debtors.Transaction

#Region " GL SalesDelivery Line "

    <Serializable()>
    Public NotInheritable Class GLSalesDeliveryLine
        Inherits SalesDeliveryLine
        Implements IAccountDetail

        Public ReadOnly Property AccountDetails As GeneralLedger.AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                ' The cache is read on every access with the current Account as the key, so the
                ' result follows account changes without being stored on the line.
                Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(Me.Account)
            End Get
        End Property

        ''' <summary>
        ''' Returning False for these two names makes them read-only on this line type, while every
        ''' other property falls through to the base class check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            'new GL line cannot have location set
            If propertyName.Equals(_LocationProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Important Fields
            ValidationRules.AddRule(Of GLSalesDeliveryLine)(AddressOf ValidateGLAccount, _AccountProperty)
            ' Priority 1 places these rules after the priority-0 account check; under CSLA's
            ' default rule processing they are not run while a priority-0 rule on the same
            ' property is broken.
            ValidationRules.AddRule(Of GLSalesDeliveryLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
            ' Unit cost is recalculated when the exclusive charge, the inclusive charge or the tax
            ' code changes.
            ValidationRules.AddRule(Of GLSalesDeliveryLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesDeliveryLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesDeliveryLine)(AddressOf UpdateUnitCost, _TaxCodeProperty, 1)
        End Sub

#Region " Data Access "
        Protected Sub New()
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As GLSalesDeliveryLine
            Return DataPortal.FetchChild(Of GLSalesDeliveryLine)(edr, SalesLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLSalesDeliveryLine
            Return DataPortal.CreateChild(Of GLSalesDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As GLSalesDeliveryLine
            Return DataPortal.CreateChild(Of GLSalesDeliveryLine)(source)
        End Function

        Private Sub Child_Create()
            ' The line type is loaded directly, which bypasses rules and the CanWriteProperty
            ' check, before the base create runs.
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            ' Both quantities are taken from the source line before the base class copies the
            ' rest, so the new line starts with the source's quantities.
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(ByVal parent As SalesDelivery, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As SalesDelivery, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As SalesDelivery, IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

#End Region
End Namespace
