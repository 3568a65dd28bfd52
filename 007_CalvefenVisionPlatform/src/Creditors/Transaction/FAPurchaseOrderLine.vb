Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.FixedAssets.Transaction
Imports Calvefen.Vision.Platform.General

Namespace Creditors.Transaction

  ''' <summary>
  ''' A fixed asset purchase order line
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class FAPurchaseOrderLine : Inherits PurchaseOrderLine
    Implements IFixedAssetDetail

#Region " Properties "

    ''' <summary>
    ''' Gets the fixed asset details.
    ''' </summary>
    ''' <value>
    ''' The fixed asset details.
    ''' </value>
    Public ReadOnly Property FixedAssetDetails As FixedAssetDetailInfo Implements IFixedAssetDetail.FixedAssetDetails
      Get
        ' The details are read from the cache on every access, keyed by Account.
        Return DetailInfoCache.GetCache.GetObject(Of FixedAssetDetailInfo)(Account)
      End Get
    End Property

    ''' <summary>
    ''' This property is private here, unlike on the invoice and requisition lines.
    ''' </summary>
    Private ReadOnly Property FixedAssetCompanyDeprecationBook As FixedAssetDepreciationBookDetailInfo
      Get
        Return FixedAssetDetails.DepreciationBooks.First(Function(obj) obj.DepreciationBook.CompanyBook)
      End Get
    End Property

#End Region

#Region " Authorisation Rules "

    ''' <summary>
    ''' Determines wheter or not a property can be written to
    ''' </summary>
    ''' <param name="propertyName" />The property name to check
    ''' <returns /><c>true</c> if the property can be written to, <c>false</c> otherwise
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      ' Location can never be written on a fixed asset line. Every other property falls through to
      ' the base check.
      If propertyName.Equals(_LocationProperty.Name) Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If

    End Function

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Add the Business/Validation Rules
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Registered on Account in group One, ahead of the related-property update in group Two and
      ' the quantity and duplicate checks in group Three.
      ValidationRules.AddRule(Of FAPurchaseOrderLine)(AddressOf ValidateFixedAsset, _
                                                       _AccountProperty, _
                                                       0)

      ValidationRules.AddRule(Of FAPurchaseOrderLine)(AddressOf UpdateFixedAssetRelatedProperties, _
                                                       _AccountProperty, _
                                                       1)

      ' Only the order quantity is capped here.
      ValidationRules.AddRule(Of FAPurchaseOrderLine)(AddressOf MaximumQuantity, _
                                                       _QuantityOrderProperty, _
                                                       2)

      ValidationRules.AddRule(Of FAPurchaseOrderLine)(AddressOf DuplicateFixedAssetLines, _
                                                     _AccountProperty, _
                                                     2)


    End Sub

    Private Shared Function ValidateFixedAsset(target As FAPurchaseOrderLine, e As RuleArgs) As Boolean

      'Validate that the Fixed Asset Exists (and the Details can be looked up)
      If Not target.FixedAssetDetails.IsValid Then
        e.Description = "This fixed asset does not exist"
        Return False
      End If

      ' The company book is read only after IsValid has passed. First throws
      ' InvalidOperationException when no depreciation book is flagged CompanyBook. Only the first
      ' failing check in the chain sets the description.
      If target.FixedAssetCompanyDeprecationBook.IsDisposed Then
        e.Description = "This fixed asset has already been disposed"
        Return False

      ElseIf target.FixedAssetCompanyDeprecationBook.AcquisitionCost <> 0 AndAlso target.QuantityOrder > target.QuantityNetInvoiced Then
        ' Posted cost fails only while the ordered quantity exceeds the net invoiced quantity. For
        ' example, ordered 1 and invoiced 0 fails, while ordered 1 and invoiced 1 passes. Orders
        ' have no acquisition date check.
        e.Description = "This fixed asset has acquisition costs posted"
        Return False

      End If

      Return True

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Protected Constructor
    ''' </summary>
    Protected Sub New()
      '' require use of factory methods
    End Sub

    ''' <summary>
    ''' Factory Method to Get a Purchase Line from the database
    ''' </summary>
    ''' <param name="edr" />The Data Reader to load from
    ''' <param name="currencyDetails" />The currency details object
    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As FAPurchaseOrderLine
      Return DataPortal.FetchChild(Of FAPurchaseOrderLine)(edr, PurchaseLineType.FA, currencyDetails)
    End Function

    ''' <summary>
    ''' Factory Method to Create a Purchase Line
    ''' </summary>
    Protected Friend Shared Function NewObject() As FAPurchaseOrderLine
      Return DataPortal.CreateChild(Of FAPurchaseOrderLine)()
    End Function

    Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As FAPurchaseOrderLine
      Return DataPortal.CreateChild(Of FAPurchaseOrderLine)(source)
    End Function

    ''' <summary>
    ''' Client Side Instantiation of the Object
    ''' </summary>
    Private Sub Child_Create()
      'Load some defaults for this object
      LoadProperty(_AccountTypeProperty, PurchaseLineType.FA)
      MyBase.Child_Create()

    End Sub

    Private Sub Child_Create(source As IPurchaseTransactionLine)
      'Load some defaults for this object
      LoadProperty(_AccountTypeProperty, PurchaseLineType.FA)

      ' Only the order quantity is taken from the source, and it is capped at one: 2 becomes 1,
      ' and values of one or less are kept. LoadProperty bypasses the write check and the rules.
      LoadProperty(_QuantityOrderProperty, IIf(source.QuantityOrder > 1, 1D, source.QuantityOrder))

      MyBase.Child_Create(source)

    End Sub

    ''' <summary>
    ''' Load the Purchase Line
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)

      'Do the Base Update
      OnFetch(edr, accountType, currencyDetails)

    End Sub

#End Region

#Region " Data Access "

    Private Sub Child_Insert(parent As PurchaseOrder)
      OnInsertUpdate(parent)

    End Sub

    Private Sub Child_Update(parent As PurchaseOrder)
      OnInsertUpdate(parent)

    End Sub

    Private Sub Child_DeleteSelf(parent As PurchaseOrder)
      OnDeleteSelf(parent)

    End Sub

#End Region

  End Class

End Namespace
