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
  ''' A fixed asset purchase invoice line
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class FAPurchaseInvoiceLine : Inherits PurchaseInvoiceLine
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
        ' The details are read from the cache on every access, keyed by Account. Nothing is held
        ' on the line itself.
        Return DetailInfoCache.GetCache.GetObject(Of FixedAssetDetailInfo)(Account)
      End Get
    End Property


    Public ReadOnly Property FixedAssetCompanyDeprecationBook As FixedAssetDepreciationBookDetailInfo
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
      ValidationRules.AddRule(Of FAPurchaseInvoiceLine)(AddressOf ValidateFixedAsset, _
                                                       _AccountProperty, _
                                                       0)

      ValidationRules.AddRule(Of FAPurchaseInvoiceLine)(AddressOf UpdateFixedAssetRelatedProperties, _
                                                       _AccountProperty, _
                                                       1)

      'The ordering of the rule groups  is important
      ValidationRules.AddRule(Of FAPurchaseInvoiceLine)(AddressOf MaximumQuantity, _
                                                         _QuantityInvoiceProperty, _
                                                         2)

      ' The same MaximumQuantity rule guards the invoice, deliver and order quantities.
      ValidationRules.AddRule(Of FAPurchaseInvoiceLine)(AddressOf MaximumQuantity, _
                                                         _QuantityDeliverProperty, _
                                                         2)

      ValidationRules.AddRule(Of FAPurchaseInvoiceLine)(AddressOf MaximumQuantity, _
                                                         _QuantityOrderProperty, _
                                                         2)

      ValidationRules.AddRule(Of FAPurchaseInvoiceLine)(AddressOf DuplicateFixedAssetLines, _
                                                        _AccountProperty, _
                                                        2)

    End Sub

    Private Shared Function ValidateFixedAsset(target As FAPurchaseInvoiceLine, e As RuleArgs) As Boolean

      'Validate that the Fixed Asset Exists (and the Details can be looked up)
      If Not target.FixedAssetDetails.IsValid Then
        e.Description = "This fixed asset does not exist"
        Return False
      End If

      ' The company book is read only after IsValid has passed. First throws
      ' InvalidOperationException when no depreciation book is flagged CompanyBook. The checks
      ' form an ElseIf chain, so only the first failing one sets the description.
      If target.FixedAssetCompanyDeprecationBook.IsDisposed Then
        e.Description = "This fixed asset has already been disposed"
        Return False

      ElseIf target.FixedAssetCompanyDeprecationBook.AcquisitionCost <> 0 AndAlso target.QuantityNetInvoiced = 0 Then
        ' Posted acquisition cost fails the line only while this line's net invoiced quantity is
        ' zero. Once the line has a net invoiced quantity, cost already on the company book no
        ' longer blocks it.
        e.Description = "This fixed asset has acquisition costs posted"
        Return False

      ElseIf target.FixedAssetCompanyDeprecationBook.AcquisitionDate.GetValueOrDefault(Date.MinValue) > target.RootParent?.TransactionDate Then
        ' A missing acquisition date counts as Date.MinValue, so it never fails this check. With
        ' no root parent the comparison yields Nothing, which If treats as False, so the line
        ' passes. For example, an asset acquired on 10 March fails on a transaction dated 5 March.
        e.Description = $"The fixed asset depreciation book transaction date is before the acquisition date: {target.FixedAssetCompanyDeprecationBook.AcquisitionDate:d}"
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
    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As FAPurchaseInvoiceLine
      ' The line type is passed as FA, and the base fetch receives it as accountType.
      Return DataPortal.FetchChild(Of FAPurchaseInvoiceLine)(edr, PurchaseLineType.FA, currencyDetails)
    End Function

    ''' <summary>
    ''' Factory Method to Create a Purchase Line
    ''' </summary>
    Protected Friend Shared Function NewObject() As FAPurchaseInvoiceLine
      Return DataPortal.CreateChild(Of FAPurchaseInvoiceLine)()
    End Function

    Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As FAPurchaseInvoiceLine
      Return DataPortal.CreateChild(Of FAPurchaseInvoiceLine)(source)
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

      ' Each quantity copied from the source is capped at one: 3 becomes 1, while 0.5 and 0 are
      ' kept as they are. LoadProperty sets the value without running the write check or the
      ' rules.
      LoadProperty(_QuantityInvoiceProperty, IIf(source.QuantityInvoice > 1, 1D, source.QuantityInvoice))
      LoadProperty(_QuantityDeliverProperty, IIf(source.QuantityDeliver > 1, 1D, source.QuantityDeliver))
      LoadProperty(_QuantityOrderProperty, IIf(source.QuantityOrder > 1, 1D, source.QuantityOrder))

      MyBase.Child_Create(source)

    End Sub

    ''' <summary>
    ''' Load the Purchase Line
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
      ' FixedAssetDetails looks up the cache by Account, so this column decides which asset the
      ' line refers to.
      LoadProperty(_AccountProperty, edr.GetInteger("FixedAssetId"))

      'Do the Base Update
      OnFetch(edr, accountType, currencyDetails)

    End Sub

#End Region

#Region " Data Access "

    Private Sub Child_Insert(parent As PurchaseInvoice, isPosted As Boolean)
      OnInsertUpdate(parent, isPosted)

    End Sub

    Private Sub Child_Update(parent As PurchaseInvoice, isPosted As Boolean)
      OnInsertUpdate(parent, isPosted)

    End Sub

    Private Sub Child_DeleteSelf(parent As PurchaseInvoice, isPosted As Boolean)
      OnDeleteSelf(parent)

    End Sub

#End Region

  End Class

End Namespace
