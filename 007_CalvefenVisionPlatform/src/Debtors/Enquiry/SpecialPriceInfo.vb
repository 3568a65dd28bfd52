' Holds one read-only row of a customer's special-price enquiry: product, group and sort-code
' details, the validity period, quantity, currency and both tax-exclusive and tax-inclusive
' prices. Instances are built only through GetObject, which passes the current reader row to the
' CSLA data portal; the portal then runs Child_Fetch to load every registered property from named
' columns. Child_Fetch first settles on one tax code from the row's tax status and tax code
' columns and the company defaults. It then uses that code to derive the inclusive normal and
' discounted prices from the exclusive ones.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Debtors.Enquiry
<Serializable()>
Public Class SpecialPriceInfo
    Inherits CalvefenReadOnlyBase(Of SpecialPriceInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Every instance reports an Id of 0, so Id cannot tell one price row from another; use Product
    ''' or ProductCode when rows must be matched.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the ProductId column. Like the other registered properties, it is set only
    ''' through LoadProperty in Child_Fetch, since the class exposes no setters.
    ''' </summary>
    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
    Public ReadOnly Property Product() As Integer
        Get
            Return GetProperty(_ProductProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
    Public ReadOnly Property ProductCode() As String
        Get
            Return GetProperty(_ProductCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)
    Public ReadOnly Property ProductDescription() As String
        Get
            Return GetProperty(_ProductDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupCode)
    Public ReadOnly Property GroupCode() As String
        Get
            Return GetProperty(_GroupCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
    Public ReadOnly Property GroupDescription() As String
        Get
            Return GetProperty(_GroupDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeCode)
    Public ReadOnly Property SortCodeCode() As String
        Get
            Return GetProperty(_SortCodeCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
    Public ReadOnly Property SortCodeDescription() As String
        Get
            Return GetProperty(_SortCodeDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)
    Public ReadOnly Property Title() As String
        Get
            Return GetProperty(_TitleProperty)
        End Get
    End Property

    ''' <summary>
    ''' StartDate and EndDate are copied unchanged from the row; no check here ensures that
    ''' StartDate is not after EndDate.
    ''' </summary>
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public ReadOnly Property StartDate() As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public ReadOnly Property EndDate() As Date
        Get
            Return GetProperty(_EndDateProperty)
        End Get
    End Property

    ''' <summary>
    ''' The two "Excluding" prices are the raw NormalPrice and DiscountPrice column values. Their
    ''' "Including" counterparts are derived from them in Child_Fetch, so the exclusive and
    ''' inclusive values of a price always come from the same read.
    ''' </summary>
    Private Shared ReadOnly _ExcludingNormalPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExcludingNormalPrice)
    Public ReadOnly Property ExcludingNormalPrice() As Decimal
        Get
            Return GetProperty(_ExcludingNormalPriceProperty)
        End Get
    End Property

    Private Shared ReadOnly _IncludingNormalPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.IncludingNormalPrice)
    Public ReadOnly Property IncludingNormalPrice() As Decimal
        Get
            Return GetProperty(_IncludingNormalPriceProperty)
        End Get
    End Property

    Private Shared ReadOnly _ExcludingDiscountedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExcludingDiscountedPrice)
    Public ReadOnly Property ExcludingDiscountedPrice() As Decimal
        Get
            Return GetProperty(_ExcludingDiscountedPriceProperty)
        End Get
    End Property
    Private Shared ReadOnly _IncludingDiscountedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.IncludingDiscountedPrice)
    Public ReadOnly Property IncludingDiscountedPrice() As Decimal
        Get
            Return GetProperty(_IncludingDiscountedPriceProperty)
        End Get
    End Property

    ''' <summary>
    ''' Read directly from the Discount column rather than computed from the normal and discounted
    ''' prices, so it is not recalculated if those prices differ.
    ''' </summary>
    Private Shared ReadOnly _DiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Discount)
    Public ReadOnly Property Discount() As Decimal
        Get
            Return GetProperty(_DiscountProperty)
        End Get
    End Property

    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    Public ReadOnly Property Quantity() As Decimal
        Get
            Return GetProperty(_QuantityProperty)
        End Get
    End Property

    Private Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
    Public ReadOnly Property CurrencyCode() As String
        Get
            Return GetProperty(_CurrencyCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescription)
    Public ReadOnly Property CurrencyDescription() As String
        Get
            Return GetProperty(_CurrencyDescriptionProperty)
        End Get
    End Property

#End Region

#Region " Factory Methods "


    ''' <summary>
    ''' Private so that instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' The reader must already be positioned on a row by a Read call, and the caller must not
    ''' advance it until this returns, because Child_Fetch reads the current row's columns.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SpecialPriceInfo

        Return DataPortal.FetchChild(Of SpecialPriceInfo)(dr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Loads every property from the current row, then computes the tax-inclusive prices. The tax
    ''' code must be settled before either inclusive price is calculated.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_ProductProperty, .GetInteger("ProductId"))
            LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
            LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
            LoadProperty(_GroupCodeProperty, .GetString("GroupCode"))
            LoadProperty(_GroupDescriptionProperty, .GetString("GroupDescription"))
            LoadProperty(_SortCodeCodeProperty, .GetString("SortCodeCode"))
            LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_TitleProperty, .GetString("Title"))
            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
            LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
            LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
            ' A non-taxable or export tax status replaces the row's TaxCodeId even when that value
            ' is non-zero. Only other statuses keep the row's own code.
            Dim taxStatusId As CustomerTaxStatus = .GetEnum(Of CustomerTaxStatus)("TaxStatusId")
            Dim taxcodeId As Integer = .GetInteger("TaxCodeId")
            ' Example: status Export with TaxCodeId 7 gives the default export tax code, not 7.
            If taxStatusId = CustomerTaxStatus.NonTaxable Then
                taxcodeId = Defaults.GetObject.NonTaxableTaxCode
            ElseIf taxStatusId = CustomerTaxStatus.Export Then
                taxcodeId = Defaults.GetObject.ExportTaxCode
            ElseIf taxcodeId = 0 Then
                taxcodeId = .GetInteger("SalesTaxCodeId")
                If taxcodeId = 0 Then
                    taxcodeId = Defaults.GetObject.TaxableTaxCode
                End If
            End If
            Dim normalPrice As Decimal = .GetDecimal("NormalPrice")
            LoadProperty(_ExcludingNormalPriceProperty, normalPrice)
            ' Inclusive price = exclusive price + TotalTax, rounded to the company's sales price
            ' precision. Decimal.Round uses banker's rounding by default: 10.00 plus tax of 1.125
            ' at precision 2 gives 11.125, which rounds to 11.12.
            LoadProperty(_IncludingNormalPriceProperty, Decimal.Round(normalPrice + Core.Transaction.TaxEngine.CalculateExclusiveTax(normalPrice, taxcodeId, 28).TotalTax, Common.DefaultManager.GetManager.IC.SalesPricePrecision))
            Dim discountPrice As Decimal = .GetDecimal("DiscountPrice")
            LoadProperty(_ExcludingDiscountedPriceProperty, discountPrice)
            ' Uses the same tax code as the normal price, so the normal and discounted inclusive
            ' prices are taxed alike and rounded to the same precision.
            LoadProperty(_IncludingDiscountedPriceProperty, Decimal.Round(discountPrice + Core.Transaction.TaxEngine.CalculateExclusiveTax(discountPrice, taxcodeId, 28).TotalTax, Common.DefaultManager.GetManager.IC.SalesPricePrecision))
            LoadProperty(_DiscountProperty, .GetDecimal("Discount"))
            LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
            LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
        End With

    End Sub

#End Region


End Class

End Namespace
