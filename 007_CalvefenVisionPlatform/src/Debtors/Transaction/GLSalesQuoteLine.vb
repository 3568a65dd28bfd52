' A general-ledger line on a sales quote that reuses the sales quote line base and loads its line
' type as GL whenever it is created. It exposes account details looked up from the account and
' keeps location and unit of measure unwritable. An account change is validated before GL-related
' properties are refreshed, and changes to unit charge or tax code refresh the unit cost. Factory
' methods go through the CSLA child data portal, which calls the matching Child_ method, and each
' of those hands persistence to base-class helpers with the owning SalesQuote.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Inventory

Namespace Debtors.Transaction

#Region " GLSalesQuoteLine "

    <Serializable()> _
    Public NotInheritable Class GLSalesQuoteLine
        Inherits SalesQuoteLine
        Implements GeneralLedger.Transaction.IAccountDetail

        Public ReadOnly Property AccountDetails() As GeneralLedger.AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                ' Read from the shared detail cache on every access and keyed on the current
                ' Account value, so changing the account yields the new account's details.
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(Account)
            End Get
        End Property

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Location and unit of measure stay read-only on this line type whatever the base
            ' class would allow; every other property defers to the base check.
            If propertyName.Equals(_LocationProperty.Name) OrElse _
               propertyName.Equals(_UnitOfMeasureProperty.Name) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority 0 runs ahead of the priority 1 rules on the same property, so the account
            ' is checked before its related properties are updated.
            ValidationRules.AddRule(Of GLSalesQuoteLine)(AddressOf ValidateGLAccount, _AccountProperty, 0)
            ValidationRules.AddRule(Of GLSalesQuoteLine)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
            ' Unit cost is recomputed when either form of the unit charge or the tax code changes.
            ValidationRules.AddRule(Of GLSalesQuoteLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesQuoteLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
            ValidationRules.AddRule(Of GLSalesQuoteLine)(AddressOf UpdateUnitCost, _TaxCodeProperty, 1)
        End Sub

        Protected Sub New()
            ' require use of factory methods.
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As GLSalesQuoteLine
            Return DataPortal.FetchChild(Of GLSalesQuoteLine)(edr, SalesLineType.GL, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As GLSalesQuoteLine
            Return DataPortal.CreateChild(Of GLSalesQuoteLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As GLSalesQuoteLine
            Return DataPortal.CreateChild(Of GLSalesQuoteLine)(source)
        End Function

        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(ByVal source As ISalesTransactionLine)
            ' The GL type and the ordered quantity are loaded here, before the base copies the
            ' rest of the source line.
            LoadProperty(_AccountTypeProperty, SalesLineType.GL)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(ByVal parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As SalesQuote)
            OnDeleteSelf(parent)
        End Sub

    End Class

#End Region

End Namespace
