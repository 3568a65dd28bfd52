' Represents one line of a debtors special price as a CSLA child business object. Each line has a
' customer side chosen by CustomerType and a product side chosen by ProductType, each keyed by a
' single account id, plus a quantity, a value, a currency and a table type that decides whether
' Value is a price or a discount percentage. Instances come only from the factory methods, which
' reach the Child_Create and Child_Fetch overloads through the CSLA data portal, and saving runs
' through Child_Insert, Child_Update and Child_DeleteSelf to stored procedures in the dr schema.
' The validation rules look up the chosen entity, reject inactive ones and cache its code into the
' read-only code properties that the sort-field properties read.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors
<Serializable()> _
Partial Public NotInheritable Class SpecialPriceDetail : Inherits CalvefenGeneralBusinessBase(Of SpecialPriceDetail)

#Region " Properties "

  ''' <summary>
  ''' Id is read-only to callers and is set only with LoadProperty: from GetNextId for new lines,
  ''' from the SpecialPriceDetailId column on fetch, and from the stored procedure's returned id
  ''' after an insert or update.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) =
    RegisterProperty(Of Integer)(Function(c) c.Id)
  Public Overrides ReadOnly Property Id() As Integer
    Get
      Return GetProperty(_IdProperty)
    End Get
  End Property

  ''' <summary>
  ''' Filled only from the SpecialPriceId column on fetch; on save the parent id passed to
  ''' Child_Insert or Child_Update is sent instead of this value.
  ''' </summary>
  Private Shared ReadOnly _ProductSPInfoIdProperty As Csla.PropertyInfo(Of Integer) =
    RegisterProperty(Of Integer)(Function(c) c.ProductSPInfoId)
  Public ReadOnly Property ProductSPInfoId() As Integer
    Get
      Return GetProperty(_ProductSPInfoIdProperty)
    End Get
  End Property

  ''' <summary>
  ''' Changing this type does not by itself re-run the account id rules, so the cached code
  ''' properties stay as they were until CustomerAccountId is validated again.
  ''' </summary>
  Private Shared ReadOnly _CustomerTypeProperty As Csla.PropertyInfo(Of SpecialPriceAccountType) =
      RegisterProperty(Of SpecialPriceAccountType)(Function(c) c.CustomerType)

  ''' <summary>
  ''' A AccountType value that indicates whether this inventory special price
  ''' applies to a list, group or account. 
  ''' </summary>
  <Required()> _
  Public Property CustomerType() As SpecialPriceAccountType
    Get
      Return GetProperty(_CustomerTypeProperty)
    End Get
    Set(ByVal value As SpecialPriceAccountType)
      SetProperty(_CustomerTypeProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' A single id whose meaning follows CustomerType: a customer id for Account, a customer group id
  ''' for Group, a sort code id for SortCode. After a fetch, -1 stands for no selection because
  ''' Child_Fetch turns a stored 0 into -1.
  ''' </summary>
  Private Shared ReadOnly _CustomerAccountIdProperty As Csla.PropertyInfo(Of Integer) =
      RegisterProperty(Of Integer)(Function(c) c.CustomerAccountId)

  ''' <summary>
  ''' The account id that this special price applies too.
  ''' </summary>
  Public Property CustomerAccountId() As Integer
    Get
      Return GetProperty(_CustomerAccountIdProperty)
    End Get
    Set(ByVal value As Integer)
      SetProperty(_CustomerAccountIdProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Decides which lookup ValidAccount, ValidGroup and ValidSortCode run for ProductAccountId,
  ''' which code column Child_Fetch reads, and which database id column DoInsertUpdate fills.
  ''' </summary>
  Private Shared ReadOnly _ProductTypeProperty As Csla.PropertyInfo(Of SpecialPriceProductType) =
      RegisterProperty(Of SpecialPriceProductType)(Function(c) c.ProductType)

  <Required()> _
  Public Property ProductType() As SpecialPriceProductType
    Get
      Return GetProperty(_ProductTypeProperty)
    End Get
    Set(ByVal value As SpecialPriceProductType)
      SetProperty(_ProductTypeProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Loaded only when the fetched product type is Structure, and CanWriteProperty allows writing it
  ''' only while ProductType is Structure.
  ''' </summary>
  Private Shared ReadOnly _StructureTypeIdProperty As Csla.PropertyInfo(Of Integer) =
      RegisterProperty(Of Integer)(Function(c) c.StructureTypeId)

  Public Property StructureTypeId() As Integer
    Get
      Return GetProperty(_StructureTypeIdProperty)
    End Get
    Set(ByVal value As Integer)
      SetProperty(_StructureTypeIdProperty, value)
    End Set
  End Property

  ''' <summary>
  ''' Like CustomerAccountId, the meaning of this id follows ProductType: product, group, sort code,
  ''' product structure, structure or structured product. A stored 0 is turned into -1 on fetch.
  ''' </summary>
  Private Shared ReadOnly _ProductAccountIdProperty As Csla.PropertyInfo(Of Integer) =
      RegisterProperty(Of Integer)(Function(c) c.ProductAccountId)

  ''' <summary>
  ''' The account id that this special price applies too.
  ''' </summary>
  Public Property ProductAccountId() As Integer
    Get
      Return GetProperty(_ProductAccountIdProperty)
    End Get
    Set(ByVal value As Integer)
      SetProperty(_ProductAccountIdProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _QuantityProperty As Csla.PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.Quantity)
  <PositiveRange()> _
  Public Property Quantity() As Decimal
    Get
      Return GetProperty(_QuantityProperty)
    End Get
    Set(ByVal value As Decimal)
      ' Quantities keep at most four decimal places, and a midpoint rounds away from zero: 2.50005
      ' is stored as 2.5001 and -2.50005 as -2.5001.
      SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
    End Set
  End Property

  Private Shared ReadOnly _ValueProperty As Csla.PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.Value)
  ''' <summary>
  ''' Holds a price when TableType is not Discount and a percentage when it is, and
  ''' ValidDiscountOrPrice applies the range that fits.
  ''' </summary>
  Public Property Value() As Decimal
    Get
      Return GetProperty(_ValueProperty)
    End Get
    Set(ByVal value As Decimal)
      SetProperty(_ValueProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _TableTypeProperty As Csla.PropertyInfo(Of SpecialPriceTableType) =
      RegisterProperty(Of SpecialPriceTableType)(Function(c) c.TableType)
  Public Property TableType() As SpecialPriceTableType
    Get
      Return GetProperty(_TableTypeProperty)
    End Get
    Set(ByVal value As SpecialPriceTableType)
      SetProperty(_TableTypeProperty, value)
      ' The allowed range for Value depends on TableType, so the Value rule is run again here. For
      ' example, a Value of 150 is valid as a price but turns broken with the discount range
      ' message once the table type is set to Discount.
      ValidationRules.CheckRules(_ValueProperty.Name)
    End Set
  End Property


  Private Shared ReadOnly _CurrencyProperty As Csla.PropertyInfo(Of Integer) =
      RegisterProperty(Of Integer)(Function(c) c.Currency)
  <Required()> _
  Public Property Currency() As Integer
    Get
      Return GetProperty(_CurrencyProperty)
    End Get
    Set(ByVal value As Integer)
      SetProperty(_CurrencyProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _CustomerCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.CustomerCode)
  ''' <summary>
  ''' This and the other read-only code properties are filled only through LoadProperty, by
  ''' Child_Fetch or as a side effect of the account id validation rules, so they can lag behind an
  ''' id until its rule runs.
  ''' </summary>
  Public ReadOnly Property CustomerCode() As String
    Get
      Return GetProperty(_CustomerCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _CustomerSortCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.CustomerSortCode)

  Public ReadOnly Property CustomerSortCode() As String
    Get
      Return GetProperty(_CustomerSortCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _CustomerGroupCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.CustomerGroupCode)
  Public ReadOnly Property CustomerGroupCode() As String
    Get
      Return GetProperty(_CustomerGroupCodeProperty)
    End Get
  End Property

  ''' <summary>
  ''' Gives the code that matches the current CustomerType so lists can sort lines by what the user
  ''' sees. Any type not listed falls back to the customer code.
  ''' </summary>
  Public ReadOnly Property CustomerSortField() As String
    Get
      Dim sortField As String

      Select Case Me.CustomerType
        Case SpecialPriceAccountType.Account
          sortField = Me.CustomerCode
        Case SpecialPriceAccountType.Group
          sortField = Me.CustomerGroupCode
        Case SpecialPriceAccountType.SortCode
          sortField = Me.CustomerSortCode
        Case Else
          sortField = Me.CustomerCode
      End Select
      Return sortField
    End Get
  End Property

  Private Shared ReadOnly _StructureTypeProperty As Csla.PropertyInfo(Of String) =
      RegisterProperty(Of String)(Function(c) c.StructureType)
  Public ReadOnly Property StructureType() As String
    Get
      Return GetProperty(_StructureTypeProperty)
    End Get
  End Property

  Private Shared ReadOnly _ProductCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.ProductCode)
  Public ReadOnly Property ProductCode() As String
    Get
      Return GetProperty(_ProductCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _ProductSortCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.ProductSortCode)

  Public ReadOnly Property ProductSortCode() As String
    Get
      Return GetProperty(_ProductSortCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _ProductGroupCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.ProductGroupCode)
  Public ReadOnly Property ProductGroupCode() As String
    Get
      Return GetProperty(_ProductGroupCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _ProductStructureCodeProperty As Csla.PropertyInfo(Of String) =
      RegisterProperty(Of String)(Function(c) c.ProductStructureCode)
  Public ReadOnly Property ProductStructureCode() As String
    Get
      Return GetProperty(_ProductStructureCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _StructuredProductCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.StructuredProductCode)
  Public ReadOnly Property StructuredProductCode() As String
    Get
      Return GetProperty(_StructuredProductCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _StructureCodeProperty As Csla.PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.StructureCode)
  Public ReadOnly Property StructureCode() As String
    Get
      Return GetProperty(_StructureCodeProperty)
    End Get
  End Property

  ''' <summary>
  ''' Product counterpart of CustomerSortField: picks the code that matches ProductType, falling
  ''' back to ProductCode for any unlisted type.
  ''' </summary>
  Public ReadOnly Property ProductSortField() As String
    Get
      Dim sortField As String

      Select Case ProductType
        Case SpecialPriceProductType.Product
          sortField = ProductCode
        Case SpecialPriceProductType.Group
          sortField = ProductGroupCode
        Case SpecialPriceProductType.SortCode
          sortField = ProductSortCode
        Case SpecialPriceProductType.ProductStructure
          sortField = ProductStructureCode
        Case SpecialPriceProductType.StructuredProduct
          sortField = StructuredProductCode
        Case SpecialPriceProductType.Structure
          sortField = StructureCode
        Case Else
          sortField = ProductCode
      End Select
      Return sortField
    End Get
  End Property

#End Region

#Region " Rules "

  ''' <summary>
  ''' Adds two conditions on top of the base class check. Currency is read-only on discount tables,
  ''' since Value is then a percentage. StructureTypeId is writable only for Structure products, and
  ''' that branch returns directly without consulting the base class.
  ''' </summary>
  Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

    If propertyName.Equals(_CurrencyProperty.Name) Then
      If Me.TableType = SpecialPriceTableType.Discount Then
        Return False
      End If
    ElseIf propertyName.Equals(_StructureTypeIdProperty.Name) Then
      Return ProductType = SpecialPriceProductType.Structure
    End If
    Return MyBase.CanWriteProperty(propertyName)
  End Function

  Protected Overrides Sub AddBusinessRules()
    ' add the base class rules first...
    MyBase.AddBusinessRules()
    With ValidationRules
      ' The value rule is given priority 10, so in CSLA's ordering it runs after rules registered
      ' at the default priority.
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidDiscountOrPrice, _ValueProperty, 10)
      ' Each lookup rule is registered on both account id properties, and the rule method reads
      ' e.PropertyName to decide whether it is checking the customer side or the product side.
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidSortCode, _CustomerAccountIdProperty)
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidSortCode, _ProductAccountIdProperty)
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidGroup, _CustomerAccountIdProperty)
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidGroup, _ProductAccountIdProperty)
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidAccount, _CustomerAccountIdProperty)
      .AddRule(Of SpecialPriceDetail)(AddressOf ValidAccount, _ProductAccountIdProperty)
    End With

  End Sub

  ''' <summary>
  ''' Applies the table type's range to Value: a discount must be from 0 to 100 inclusive, so 0 and
  ''' 100 both pass and 100.01 fails, while a price only has to be zero or more. A target that is
  ''' not a SpecialPriceDetail is reported as broken without a description.
  ''' </summary>
  Private Shared Function ValidDiscountOrPrice(ByVal target As Object, ByVal e As Csla.Validation.RuleArgs) As Boolean
    Dim spd = TryCast(target, SpecialPriceDetail)

    If spd IsNot Nothing Then
      If spd.TableType = SpecialPriceTableType.Discount Then
        If CType(spd.Value, Double) < 0 OrElse CType(spd.Value, Double) > 100 Then
          e.Description = "Discount percentage must be in the range 0% to 100%"
          Return False
        End If
      Else
        If spd.Value < 0 Then
          e.Description = "Price entered cannot be negative."
          Return False
        End If
        If spd.Value > Decimal.MaxValue Then
          e.Description = "Price entered is not a valid entry."
          Return False
        End If
      End If
      Return True
    End If

    Return False

  End Function


  ''' <summary>
  ''' Applies only when the side being validated uses a sort code. One SortCodeDetailInfo supplies
  ''' both flags, so a sort code can be valid for customers but not for products, or the reverse.
  ''' The code is cached even when the flag makes the rule fail, and the description only shows when
  ''' the result is False.
  ''' </summary>
  Private Shared Function ValidSortCode(ByVal target As SpecialPriceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
    Dim isValid As Boolean = False
    Dim scd As SortCodeDetailInfo
    If e.PropertyName.Equals("CustomerAccountId") AndAlso target.CustomerType = SpecialPriceAccountType.SortCode Then
      scd = SortCodeDetailInfo.GetObject(target.CustomerAccountId)
      e.Description = "Not a valid customer sort code"
      isValid = scd.CustomerActive
      target.LoadProperty(Of String)(_CustomerSortCodeProperty, scd.Code)
    ElseIf e.PropertyName.Equals("ProductAccountId") AndAlso target.ProductType = SpecialPriceProductType.SortCode Then
      scd = SortCodeDetailInfo.GetObject(target.ProductAccountId)
      e.Description = "Not a valid product sort code"
      isValid = scd.ProductActive
      target.LoadProperty(Of String)(_ProductSortCodeProperty, scd.Code)
    Else
      isValid = True
    End If
    Return isValid
  End Function

  ''' <summary>
  ''' For a group on either side, fetches the group details by id, fails when the group is inactive,
  ''' and otherwise caches the group code for display and sorting. Every other customer or product
  ''' type passes untouched.
  ''' </summary>
  Private Shared Function ValidGroup(ByVal target As SpecialPriceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If e.PropertyName.Equals("CustomerAccountId") Then
      If target.CustomerType = SpecialPriceAccountType.Group Then
        Dim cgdi = CustomerGroupDetailInfo.GetObject(target.CustomerAccountId)
        If cgdi.Active = False Then
          e.Description = "Not a valid customer group"
          Return False
        Else
          target.LoadProperty(Of String)(_CustomerGroupCodeProperty, cgdi.Code)
        End If
      End If
    ElseIf e.PropertyName.Equals("ProductAccountId") Then
      If target.ProductType = SpecialPriceProductType.Group Then
        Dim pgdi = ProductGroupDetailInfo.GetObject(target.ProductAccountId)
        If pgdi.Active = False Then
          e.Description = "Not a valid product group"
          Return False
        Else
          target.LoadProperty(Of String)(_ProductGroupCodeProperty, pgdi.Code)
        End If
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Validates single-account selections on both sides and caches their codes. The licence check
  ''' runs first: any positive product id with one of the three structure-based product types fails
  ''' when the licence lacks structured stock, before any lookup is done.
  ''' </summary>
  Private Shared Function ValidAccount(ByVal target As SpecialPriceDetail, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If target.ProductAccountId > 0 AndAlso e.PropertyName.Equals("ProductAccountId") Then
      If (target.ProductType = SpecialPriceProductType.StructuredProduct OrElse
        target.ProductType = SpecialPriceProductType.Structure OrElse
        target.ProductType = SpecialPriceProductType.ProductStructure) AndAlso
       Not LicenseRights.ModuleRights.HasStructuredStock Then
        e.Description = "You cannot use Structured products with your current licence."
        Return False
      End If
    End If
    If e.PropertyName.Equals("CustomerAccountId") AndAlso target.CustomerType = SpecialPriceAccountType.Account Then
      ' -1 means no customer chosen; it passes the rule and clears the cached code rather than
      ' attempting a lookup.
      If target.CustomerAccountId <> -1 Then
        Dim cust = CustomerDetailInfo.GetObject(target.CustomerAccountId)
        If cust.Active = False Then
          e.Description = "Not a valid customer"
          Return False
        Else
          target.LoadProperty(Of String)(_CustomerCodeProperty, cust.Code)
        End If
      Else
        target.LoadProperty(Of String)(_CustomerCodeProperty, String.Empty)
      End If

    ElseIf e.PropertyName.Equals("ProductAccountId") AndAlso target.ProductType = SpecialPriceProductType.Product Then
      If target.ProductAccountId <> -1 Then
        ' The product check is left to the shared CommonRules.ValidProduct, which fills the rule
        ' description itself; the product code is fetched only when that check passes.
        If CommonRules.ValidProduct(target, e) Then
          'IS Product
          Dim prd = ProductDetailInfo.GetObject(target.ProductAccountId)
          target.LoadProperty(Of String)(_ProductCodeProperty, prd.Code)
        Else
          Return False
        End If
      Else
        target.LoadProperty(Of String)(_ProductCodeProperty, String.Empty)
      End If

    ElseIf e.PropertyName.Equals("ProductAccountId") AndAlso
           target.ProductType = SpecialPriceProductType.StructuredProduct Then
      ' Unlike plain products, structure-based types need a positive id, so both -1 and 0 fail
      ' with the same message as an inactive entity.
      If target.ProductAccountId > 0 Then
        'IS StructuredProduct
        Dim sp = StructuredProductDetailInfo.GetObject(target.ProductAccountId)
        If sp.Active = False Then
          e.Description = "Not a valid structured product"
          Return False
        Else
          target.LoadProperty(Of String)(_StructuredProductCodeProperty, sp.Code)
        End If
      Else
        e.Description = "Not a valid structured product"
        Return False
      End If

    ElseIf e.PropertyName.Equals("ProductAccountId") AndAlso target.ProductType = SpecialPriceProductType.ProductStructure Then
      If target.ProductAccountId > 0 Then
        'IS Product Structure
        Dim ps = ProductStructureDetailInfo.GetObject(target.ProductAccountId)
        If ps.Active = False Then
          e.Description = "Not a valid product structure"
          Return False
        Else
          target.LoadProperty(Of String)(_ProductStructureCodeProperty, ps.Code)
        End If
      Else
        e.Description = "Not a valid product structure"
        Return False
      End If

    ElseIf e.PropertyName.Equals("ProductAccountId") AndAlso target.ProductType = SpecialPriceProductType.Structure Then
      If target.ProductAccountId > 0 Then
        'is structure
        Dim str = StructureDetailInfo.GetObject(target.ProductAccountId)
        If str.Active = False Then
          e.Description = "Not a valid structure"
          Return False
        Else
          target.LoadProperty(Of String)(_StructureCodeProperty, str.Code)
        End If
      Else
        e.Description = "Not a valid structure"
        Return False
      End If
    End If
    Return True
  End Function

#End Region

#Region " Constructors "

  ''' <summary>
  ''' The constructor is private so that the factory methods are the only way to get an instance.
  ''' </summary>
  Private Sub New()
    'require use of factory methods
    ' Disable IEditableObject support (if you have childrean that inherit from a base class that supports IEditableObject calling BeginEdit/cancelEdit/applyEdit for each child is expensive)
    Me.DisableIEditableObject = True
  End Sub

#End Region

#Region " Factory Methods "

  ''' <summary>
  ''' Builds a new unsaved line by copying another line's selections into a possibly different table
  ''' type, for example to copy a price table into a discount table.
  ''' </summary>
  Protected Friend Shared Function NewObject(ByVal source As SpecialPriceDetail, ByVal tableType As SpecialPriceTableType, ByVal setIdToZero As [Enum]) As SpecialPriceDetail
    Return Csla.DataPortal.CreateChild(Of SpecialPriceDetail)(source, tableType, setIdToZero)
  End Function

  ''' <summary>
  ''' Builds a line from the current row of an open reader. The table type is passed in, not read
  ''' from the row, because Child_Fetch does not read it from the data.
  ''' </summary>
  Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal tableType As SpecialPriceTableType) As SpecialPriceDetail
    Return Csla.DataPortal.FetchChild(Of SpecialPriceDetail)(dr, tableType)
  End Function

  ''' <summary>
  ''' Creates a blank line for the given table type through the data portal, which calls the
  ''' one-argument Child_Create.
  ''' </summary>
  Friend Shared Function GetObject(ByVal tableType As SpecialPriceTableType) As SpecialPriceDetail
    Return Csla.DataPortal.CreateChild(Of SpecialPriceDetail)(tableType)
  End Function

  Protected Sub Child_Create(ByVal tableType As SpecialPriceTableType)
    ' The id from GetNextId only identifies the unsaved line; DoInsertUpdate replaces it with the
    ' id the stored procedure returns.
    LoadProperty(Of Integer)(_IdProperty, GetNextId())
    ' Defaults for a new line: quantity 1, value 0, a single customer account and a single
    ' product, currency 1. LoadProperty is used so that neither authorization nor the rules run
    ' while these are set.
    LoadProperty(_QuantityProperty, 1)
    LoadProperty(_ValueProperty, 0)
    LoadProperty(Of SpecialPriceAccountType)(_CustomerTypeProperty, SpecialPriceAccountType.Account)
    LoadProperty(Of SpecialPriceProductType)(_ProductTypeProperty, SpecialPriceProductType.Product)
    LoadProperty(Of SpecialPriceTableType)(_TableTypeProperty, tableType)
    LoadProperty(Of Integer)(_CurrencyProperty, 1)
    MyBase.Child_Create()
  End Sub

  ''' <summary>
  ''' Copies only the selections, quantity, value and currency from the source. The source's Id and
  ''' its cached code properties are not copied, so codes appear once the rules or a fetch fill
  ''' them.
  ''' </summary>
  Private Sub Child_Create(ByVal source As SpecialPriceDetail, ByVal tableType As SpecialPriceTableType, ByVal setIdToZero As [Enum])
    LoadProperty(Of SpecialPriceAccountType)(_CustomerTypeProperty, source.CustomerType)
    LoadProperty(Of Integer)(_CustomerAccountIdProperty, source.CustomerAccountId)
    LoadProperty(Of SpecialPriceProductType)(_ProductTypeProperty, source.ProductType)
    LoadProperty(Of Integer)(_ProductAccountIdProperty, source.ProductAccountId)
    LoadProperty(Of Decimal)(_QuantityProperty, source.Quantity)
    LoadProperty(Of Decimal)(_ValueProperty, source.Value)
    LoadProperty(Of SpecialPriceTableType)(_TableTypeProperty, tableType)
    LoadProperty(Of Integer)(_CurrencyProperty, source.Currency)
    MyBase.Child_Create()
  End Sub

  Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal tableType As SpecialPriceTableType)
    With edr
      LoadProperty(Of Integer)(_IdProperty, .GetInteger("SpecialPriceDetailId"))
      LoadProperty(Of Integer)(_ProductSPInfoIdProperty, .GetInteger("SpecialPriceId"))
      ' The customer type is loaded first because the Select below reads it to decide which id and
      ' code columns hold this line's customer.
      LoadProperty(_CustomerTypeProperty, .GetInteger("CustomerType"))

      Select Case Me.CustomerType
        Case SpecialPriceAccountType.Account
          LoadProperty(Of Integer)(_CustomerAccountIdProperty, .GetInteger("CustomerId"))
          LoadProperty(Of String)(_CustomerCodeProperty, .GetString("CustomerCode"))
        Case SpecialPriceAccountType.Group
          LoadProperty(Of Integer)(_CustomerAccountIdProperty, .GetInteger("CustomerGroupId"))
          LoadProperty(Of String)(_CustomerGroupCodeProperty, .GetString("CustomerGroupCode"))
        Case SpecialPriceAccountType.SortCode
          LoadProperty(Of Integer)(_CustomerAccountIdProperty, .GetInteger("CustomerSortCodeId"))
          LoadProperty(Of String)(_CustomerSortCodeProperty, .GetString("CustomerSortCode"))
      End Select

      ' Same pattern for the product side: the type is loaded first, then only the id and code
      ' columns that belong to it are read. Structure also brings its structure type id and code.
      LoadProperty(_ProductTypeProperty, .GetInteger("ProductType"))
      Select Case Me.ProductType
        Case SpecialPriceProductType.Product
          LoadProperty(Of Integer)(_ProductAccountIdProperty, .GetInteger("ProductId"))
          LoadProperty(Of String)(_ProductCodeProperty, .GetString("ProductCode"))
        Case SpecialPriceProductType.Group
          LoadProperty(Of Integer)(_ProductAccountIdProperty, .GetInteger("ProductGroupId"))
          LoadProperty(Of String)(_ProductGroupCodeProperty, .GetString("ProductGroupCode"))
        Case SpecialPriceProductType.SortCode
          LoadProperty(Of Integer)(_ProductAccountIdProperty, .GetInteger("ProductSortCodeId"))
          LoadProperty(Of String)(_ProductSortCodeProperty, .GetString("ProductSortCode"))
        Case SpecialPriceProductType.StructuredProduct
          LoadProperty(Of Integer)(_ProductAccountIdProperty, .GetInteger("StructuredProductId"))
          LoadProperty(Of String)(_StructuredProductCodeProperty, .GetString("StructuredProductCode"))
        Case SpecialPriceProductType.Structure
          LoadProperty(Of Integer)(_ProductAccountIdProperty, .GetInteger("StructureId"))
          LoadProperty(Of String)(_StructureCodeProperty, .GetString("StructureCode"))
          LoadProperty(Of Integer)(_StructureTypeIdProperty, .GetInteger("StructureTypeId"))
          LoadProperty(Of String)(_StructureTypeProperty, .GetString("StructureTypeCode"))
        Case SpecialPriceProductType.ProductStructure
          LoadProperty(Of Integer)(_ProductAccountIdProperty, .GetInteger("ProductStructureId"))
          LoadProperty(Of String)(_ProductStructureCodeProperty, .GetString("ProductStructureCode"))
      End Select

      ' A 0 id stored for an unused side becomes -1, the value the rules treat as no selection. A
      ' customer type not listed in the Select also ends up here, because its id was never loaded
      ' and so reads as 0.
      If Me.CustomerAccountId = 0 Then
        LoadProperty(_CustomerAccountIdProperty, -1)
      End If
      If Me.ProductAccountId = 0 Then
        LoadProperty(_ProductAccountIdProperty, -1)
      End If

      LoadProperty(Of Decimal)(_QuantityProperty, .GetDecimal("Quantity"))
      LoadProperty(Of Decimal)(_ValueProperty, .GetDecimal("Value"))
      ' The table type comes from the caller, not from the row.
      LoadProperty(Of SpecialPriceTableType)(_TableTypeProperty, tableType)
      LoadProperty(Of Integer)(_CurrencyProperty, .GetInteger("CurrencyId"))
    End With
  End Sub

  ''' <summary>
  ''' Inserts and updates share one merge procedure, which tells them apart by the id it is given.
  ''' </summary>
  Private Sub Child_Insert(ByVal parentId As Integer)
    DoInsertUpdate(parentId)
  End Sub

  Private Sub Child_Update(ByVal parentId As Integer)
    DoInsertUpdate(parentId)
  End Sub

  ''' <summary>
  ''' Removes the line by its own id alone, opening a platform connection for the single stored
  ''' procedure call.
  ''' </summary>
  Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd = ctx.Connection.CreateCommand
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.CommandText = "[dr].[deleteSpecialPriceDetail]"
        cmd.Parameters.AddWithValue("@SpecialPriceDetailId", ReadProperty(_IdProperty))
        cmd.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Saves the line through one merge procedure. The id goes in as an input-output parameter so the
  ''' procedure can return the id under which the row was stored, and that value is loaded back into
  ''' Id. The generic account ids are spread over type-specific parameters, and every parameter that
  ''' does not match the current type gets 0.
  ''' </summary>
  Private Sub DoInsertUpdate(ByVal ParentId As Integer)
    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd = ctx.Connection.CreateCommand
        cmd.CommandType = System.Data.CommandType.StoredProcedure
        cmd.CommandText = "[dr].[mergeSpecialPriceDetail]"

        Dim dr_specialPriceDetailId As New SqlParameter("@SpecialPriceDetailId", System.Data.SqlDbType.Int)
        dr_specialPriceDetailId.Direction = System.Data.ParameterDirection.InputOutput
        dr_specialPriceDetailId.Value = Id

        ' While this block is open, CSLA property checks are suspended, so the property reads
        ' below are not blocked by CanWriteProperty or authorization rules.
        Using (BypassPropertyChecks)
          cmd.Parameters.Add(dr_specialPriceDetailId)
          cmd.Parameters.AddWithValue("@SpecialPriceId", ParentId)

          cmd.Parameters.AddWithValue("@CustomerType", Me.CustomerType)
          ' For a single customer the id is sent only when it is positive, so the -1 meaning no
          ' customer is stored as 0, the value Child_Fetch turns back into -1.
          cmd.Parameters.AddWithValue("@CustomerId", If(Me.CustomerType = SpecialPriceAccountType.Account AndAlso Me.CustomerAccountId > 0, Me.CustomerAccountId, 0))
          cmd.Parameters.AddWithValue("@CustomerGroupId", If(Me.CustomerType = SpecialPriceAccountType.Group, Me.CustomerAccountId, 0))
          cmd.Parameters.AddWithValue("@CustomerSortCodeId", If(Me.CustomerType = SpecialPriceAccountType.SortCode, Me.CustomerAccountId, 0))

          cmd.Parameters.AddWithValue("@ProductType", Me.ProductType)
          ' The product id gets the same positive-only treatment as the customer id, so an
          ' unselected product (-1) is saved as 0.
          cmd.Parameters.AddWithValue("@ProductId", If(Me.ProductType = SpecialPriceProductType.Product AndAlso Me.ProductAccountId > 0, Me.ProductAccountId, 0))
          cmd.Parameters.AddWithValue("@ProductGroupId", If(Me.ProductType = SpecialPriceProductType.Group, Me.ProductAccountId, 0))
          cmd.Parameters.AddWithValue("@ProductSortCodeId", If(Me.ProductType = SpecialPriceProductType.SortCode, Me.ProductAccountId, 0))
          cmd.Parameters.AddWithValue("@ProductStructureId", If(Me.ProductType = SpecialPriceProductType.ProductStructure, Me.ProductAccountId, 0))
          cmd.Parameters.AddWithValue("@StructureId", If(Me.ProductType = SpecialPriceProductType.Structure, Me.ProductAccountId, 0))
          cmd.Parameters.AddWithValue("@StructuredProductId", If(Me.ProductType = SpecialPriceProductType.StructuredProduct, Me.ProductAccountId, 0))

          cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
          cmd.Parameters.AddWithValue("@Value", Me.Value)
          cmd.Parameters.AddWithValue("@CurrencyId", Me.Currency)

          ' The user name comes from the current principal, so a save needs that principal to be
          ' set.
          cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
          ' This parameter is output only, so the Date.Now given here is never sent; the procedure
          ' sets the value.
          cmd.Parameters.AddWithValue("@LastModifiedOn", Date.Now).Direction = System.Data.ParameterDirection.Output

          cmd.ExecuteNonQuery()
          ' Loading the returned id is what turns the temporary id from GetNextId into the stored
          ' one, so a later update or delete targets the right row.
          LoadProperty(_IdProperty, Convert.ToInt32(dr_specialPriceDetailId.Value))
        End Using
      End Using
    End Using
  End Sub

#End Region

End Class
End Namespace
