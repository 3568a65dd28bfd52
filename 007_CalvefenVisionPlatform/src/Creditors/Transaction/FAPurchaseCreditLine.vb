' Represents a purchase credit line whose Account holds a fixed asset id. It reads that asset's
' details and company depreciation book from a shared cache to validate the credit. Rules
' registered in AddBusinessRules check four things: the asset exists, it has been acquired, it is
' not disposed, and it was acquired no later than the transaction date. A further rule keeps the
' credited amount before tax within the asset's net value. Lines are built through the DataPortal
' child factories, which mark the line type as FA and cap copied quantities at one. Saving and
' deleting hand off to the base class helpers.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.FixedAssets.Transaction
Imports Calvefen.Vision.Platform.FixedAssets

Namespace Creditors.Transaction

  <Serializable()> _
  Public NotInheritable Class FAPurchaseCreditLine
    Inherits PurchaseCreditLine
    Implements IFixedAssetDetail

    Public ReadOnly Property FixedAssetDetails() As FixedAssetDetailInfo Implements IFixedAssetDetail.FixedAssetDetails
      Get
        ' Looked up on every read by the current Account value, so it follows whichever asset the
        ' line points to at that moment.
        Return DetailInfoCache.GetCache.GetObject(Of FixedAssetDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property FixedAssetCompanyDeprecationBook() As FixedAssetDepreciationBookDetailInfo
      Get
        ' First throws if no depreciation book is flagged as the company book, so it should only
        ' be read once the asset details are known to be valid.
        Return Me.FixedAssetDetails.DepreciationBooks.First(Function(obj) obj.DepreciationBook.CompanyBook)
      End Get
    End Property

    Protected Overrides Sub UpdatesForExchangeRateChanged()
      MyBase.UpdatesForExchangeRateChanged()
      ' Base amounts shift with the rate, so the unit cost property matching the price entry mode
      ' is revalidated. This re-runs CreditLimit against the net value and raises change
      ' notification for that property.
      If Me.RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
        Me.CheckRules(ValidationRuleState.OnFetch, _UnitCostExclusiveProperty)
        Me.PropertyHasChanged(_UnitCostExclusiveProperty.Name)
      Else
        Me.CheckRules(ValidationRuleState.OnFetch, _UnitCostInclusiveProperty)
        Me.PropertyHasChanged(_UnitCostInclusiveProperty.Name)
      End If
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      ' Location can never be edited on a fixed asset line, whatever the base class would allow.
      If propertyName.Equals(_LocationProperty.Name) Then
        Return False
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Priority 0 validation of the asset runs before the priority 1 rule that updates
      ' asset-related properties and before the priority 2 quantity and duplicate checks.
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine)(AddressOf ValidateFixedAsset, _AccountProperty, 0)
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine) _
        (AddressOf PurchaseLine(Of PurchaseCreditLine).UpdateFixedAssetRelatedProperties, _AccountProperty, 1)
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine) _
        (AddressOf PurchaseLine(Of PurchaseCreditLine).MaximumQuantity, _QuantityCreditProperty, 2)
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine) _
        (AddressOf PurchaseLine(Of PurchaseCreditLine).MaximumQuantity, _QuantityReturnProperty, 2)
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine) _
        (AddressOf PurchaseLine(Of PurchaseCreditLine).MaximumQuantity, _QuantityBackOrderProperty, 2)
      ' Registered on both unit costs; CreditLimit itself decides which of the two actually gets
      ' checked.
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine)(AddressOf CreditLimit, _UnitCostInclusiveProperty, 0)
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine)(AddressOf CreditLimit, _UnitCostExclusiveProperty, 0)
      Me.ValidationRules.AddRule(Of FAPurchaseCreditLine) _
        (AddressOf PurchaseLine(Of PurchaseCreditLine).DuplicateFixedAssetLines, _AccountProperty, 2)

      ' Changing the quantity, discount or tax code re-runs the rules on both unit costs,
      ' so the credit limit is checked again.
      Me.ValidationRules.AddDependentProperty(_QuantityCreditProperty, _UnitCostExclusiveProperty)
      Me.ValidationRules.AddDependentProperty(_DiscountPercentageProperty, _UnitCostExclusiveProperty)
      Me.ValidationRules.AddDependentProperty(_TaxCodeProperty, _UnitCostExclusiveProperty)
      Me.ValidationRules.AddDependentProperty(_QuantityCreditProperty, _UnitCostInclusiveProperty)
      Me.ValidationRules.AddDependentProperty(_DiscountPercentageProperty, _UnitCostInclusiveProperty)
      Me.ValidationRules.AddDependentProperty(_TaxCodeProperty, _UnitCostInclusiveProperty)
    End Sub

    Private Shared Function ValidateFixedAsset(ByVal target As FAPurchaseCreditLine, ByVal e As RuleArgs) As Boolean
      If Not target.FixedAssetDetails.IsValid Then
        e.Description = "This fixed asset does not exist"
        Return False
      End If
      ' The existence check must come first, because the company book lookup used from here on
      ' relies on valid asset details.
      If target.FixedAssetCompanyDeprecationBook.IsDisposed Then
        e.Description = "This fixed asset has already been disposed"
        Return False
      End If
      If Not target.FixedAssetCompanyDeprecationBook.IsAcquired Then
        e.Description = "Acquisition costs have not been posted"
        Return False
      End If
      ' If RootParent is Nothing, the comparison yields Nothing, which If treats as False, so the
      ' rule passes.
      If target.FixedAssetCompanyDeprecationBook.AcquisitionDate > target.RootParent?.TransactionDate Then
        e.Description = String.Format("The fixed asset depreciation book transaction date is before the acquisition date: {0:d}", target.FixedAssetCompanyDeprecationBook.AcquisitionDate)
        Return False
      End If
      Return True
    End Function

    Private Shared Function CreditLimit(ByVal target As FAPurchaseCreditLine, ByVal e As RuleArgs) As Boolean
      ' No asset has been chosen yet, so there is no net value to compare against.
      If target.Account = 0 Then
        Return True
      End If
      ' The check applies only when the validated property's name contains the current price entry
      ' mode's name, tying it to the unit cost used for entry; for the other unit cost the rule
      ' passes. Example: BaseTotal 1150 and BaseTax 150 give 1000, which is more than a net value
      ' of 900, so the rule fails.
      If target.RootParent IsNot Nothing AndAlso e.PropertyName.Contains(target.RootParent.PriceEntryMode.ToString) AndAlso _
         (target.BaseTotal - target.BaseTax) > target.FixedAssetCompanyDeprecationBook.AssetNetValue Then
        e.Description = "Cannot credit for more than the asset net value"
        Return False
      End If
      Return True
    End Function

    Protected Sub New()
      ' require use of factory methods
    End Sub

#Region " Factory Methods "

    Protected Friend Shared Shadows Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) _
      As FAPurchaseCreditLine

      ' Fetches with the line type fixed to FA, which Child_Fetch passes on to OnFetch.
      Return DataPortal.FetchChild(Of FAPurchaseCreditLine)(edr, PurchaseLineType.FA, currencyDetails)
    End Function
    Protected Friend Shared Shadows Function NewObject() As FAPurchaseCreditLine
      Return DataPortal.CreateChild(Of FAPurchaseCreditLine)()
    End Function

    Protected Friend Shared Shadows Function NewObject(ByVal source As IPurchaseTransactionLine) As FAPurchaseCreditLine
      Return DataPortal.CreateChild(Of FAPurchaseCreditLine)(source)
    End Function

#End Region

#Region " Data Access "

    'Called by DataPortal to create a new Child object
    Private Sub Child_Create()
      LoadProperty(_AccountTypeProperty, PurchaseLineType.FA)
      MyBase.Child_Create()
    End Sub

    'Called by DataPortal to create a new Child object
    Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
      LoadProperty(_AccountTypeProperty, PurchaseLineType.FA)
      ' Each copied quantity above 1 is cut to 1, while smaller values pass through unchanged. For
      ' example, 3 becomes 1 and 0.5 stays 0.5.
      LoadProperty(_QuantityCreditProperty, IIf(source.QuantityCredit > 1, 1D, source.QuantityCredit))
      LoadProperty(_QuantityReturnProperty, IIf(source.QuantityReturn > 1, 1D, source.QuantityReturn))
      LoadProperty(_QuantityBackOrderProperty, IIf(source.QuantityBackOrder > 1, 1D, source.QuantityBackOrder))
      MyBase.Child_Create(source)
    End Sub

    'Called by DataPortal to create an existing Child from data in DB
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
      ' The FixedAssetId column becomes the Account before the shared fetch logic runs.
      LoadProperty(_AccountProperty, edr.GetInteger("FixedAssetId"))
      Me.OnFetch(edr, accountType, currencyDetails)
    End Sub

    'Called by DataPortal to insert a new Child into the DB
    Private Sub Child_Insert(ByVal parent As PurchaseCredit, ByVal isPosted As Boolean)
      ' Insert and update share OnInsertUpdate, receiving the parent credit and the posted flag as
      ' given.
      Me.OnInsertUpdate(parent, isPosted)
    End Sub

    'Called by DataPortal to update an existing Child
    Private Sub Child_Update(ByVal parent As PurchaseCredit, ByVal isPosted As Boolean)
      Me.OnInsertUpdate(parent, isPosted)
    End Sub

    'Called by DataPortal to delete this Child from list
    Private Sub Child_DeleteSelf(ByVal parent As PurchaseCredit, ByVal isPosted As Boolean)
      Me.OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
