' Models a purchase return line whose Account holds a fixed asset id rather than a stock or ledger
' account, loaded from the FixedAssetId column. The asset's details come from a shared cache keyed
' by that id, and the company depreciation book is picked from them. Validation checks that the
' asset exists and is not disposed, and warns when nothing was delivered. Factory methods go
' through the CSLA child data portal, which calls the matching private Child_ methods. Saving and
' deleting are handed on to the base line's OnInsertUpdate and OnDeleteSelf.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.FixedAssets
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.FixedAssets.Transaction

Namespace Creditors.Transaction

<Serializable()> _
Public NotInheritable Class FAPurchaseReturnLine
    Inherits PurchaseReturnLine
    Implements IFixedAssetDetail

    ''' <summary>
    ''' Looked up from DetailInfoCache on each read using Account as the key, so changing Account
    ''' changes which asset every later read sees.
    ''' </summary>
    Public ReadOnly Property FixedAssetDetails() As FixedAssetDetailInfo Implements IFixedAssetDetail.FixedAssetDetails
        Get
            Return DetailInfoCache.GetCache().GetObject(Of FixedAssetDetailInfo)(Account)
        End Get
    End Property

    Public ReadOnly Property FixedAssetCompanyDeprecationBook() As FixedAssetDepreciationBookDetailInfo
        Get
            ' First throws if no depreciation book has CompanyBook set, so callers must know the
            ' asset exists and has a company book.
            Return FixedAssetDetails.DepreciationBooks.First(Function(obj) obj.DepreciationBook.CompanyBook)
        End Get
    End Property

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        ' The location of a fixed asset line cannot be edited, whatever the base class allows.
        If propertyName.Equals(_LocationProperty.Name) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

    ''' <summary>
    ''' Rules run from lower priority numbers to higher ones, so existence and disposal are checked
    ''' before asset-related properties are refreshed and before the quantity and duplicate checks.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of FAPurchaseReturnLine)(AddressOf ValidateFixedAsset, _AccountProperty, 0)
        ValidationRules.AddRule(Of FAPurchaseReturnLine)(AddressOf UpdateFixedAssetRelatedProperties, _AccountProperty, 1)
        ValidationRules.AddRule(Of FAPurchaseReturnLine)(AddressOf MaximumQuantity, _QuantityReturnProperty, 2)
        ValidationRules.AddRule(Of FAPurchaseReturnLine)(AddressOf MaximumQuantity, _QuantityBackOrderProperty, 2)
        ValidationRules.AddRule(Of FAPurchaseReturnLine)(AddressOf DuplicateFixedAssetLines, _AccountProperty, 2)
    End Sub

    Private Shared Function ValidateFixedAsset(ByVal target As FAPurchaseReturnLine, ByVal e As RuleArgs) As Boolean

        ' The existence test comes first because FixedAssetCompanyDeprecationBook calls First on
        ' the asset's books and would throw for an asset that does not exist.
        If Not target.FixedAssetDetails.IsValid Then
            e.Description = "This fixed asset does not exist"
            Return False
        ElseIf target.FixedAssetCompanyDeprecationBook.IsDisposed() Then
            e.Description = "This fixed asset has already been disposed"
            Return False
        ElseIf Decimal.Compare(target.QuantityNetDelivered, 0D) = 0 Then
            ' Warning severity reports the message but, under CSLA, does not make the object
            ' invalid, so such a return can still be saved.
            e.Severity = RuleSeverity.Warning
            e.Description = "Returns without an order are not advised"
            Return False
        End If

        Return True

    End Function

#Region " Factory "

    ''' <summary>
    ''' The FA line type is passed to Child_Fetch and on to OnFetch, so the base class reads the row
    ''' as a fixed asset line.
    ''' </summary>
    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As FAPurchaseReturnLine
        Return DataPortal.FetchChild(Of FAPurchaseReturnLine)(edr, PurchaseLineType.FA, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As FAPurchaseReturnLine
        Return DataPortal.CreateChild(Of FAPurchaseReturnLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As FAPurchaseReturnLine
        Return DataPortal.CreateChild(Of FAPurchaseReturnLine)(source)
    End Function

    Protected Sub New()
        ' do not use
    End Sub

    Private Sub Child_Create()
        LoadProperty(_AccountTypeProperty, PurchaseLineType.FA)
        MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
        LoadProperty(_AccountTypeProperty, PurchaseLineType.FA)
        ' A fixed asset line returns at most one unit: a source quantity of 3 becomes 1, while 0.5
        ' or 0 is copied unchanged.
        LoadProperty(_QuantityReturnProperty, IIf((source.QuantityReturn > 1), CType(1, Decimal), source.QuantityReturn))
        ' The back order quantity is capped at one in the same way, before the base Child_Create
        ' copies the remaining source values.
        LoadProperty(_QuantityBackOrderProperty, IIf((source.QuantityBackOrder > 1), CType(1, Decimal), source.QuantityBackOrder))
        MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
        ' The fixed asset id is loaded into Account before OnFetch so that the rest of the fetch
        ' and later cache lookups use it.
        LoadProperty(_AccountProperty, edr.GetInteger("FixedAssetId"))
        OnFetch(edr, accountType, currencyDetails)
    End Sub

    Private Sub Child_Insert(ByVal parent As PurchaseReturn, ByVal isPosted As Boolean)
        OnInsertUpdate(parent, isPosted)
    End Sub

    Private Sub Child_Update(ByVal parent As PurchaseReturn, ByVal isPosted As Boolean)
        OnInsertUpdate(parent, isPosted)
    End Sub

    ''' <summary>
    ''' Only the parent is passed on; isPosted is not used when deleting.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal parent As PurchaseReturn, ByVal isPosted As Boolean)
        OnDeleteSelf(parent)
    End Sub
#End Region


End Class

End Namespace
