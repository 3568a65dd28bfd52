' Builds a read-only price-scale entry for a product from one data-reader row. It scales the
' stored price by a unit-of-measure factor and derives both a tax-exclusive and a tax-inclusive
' charge. GetObject hands the reader and pricing inputs to the CSLA data portal, which creates the
' instance through the private constructor and calls Child_Fetch once to load the properties.
' Price picks one of the two stored charges according to the TaxInclusive flag supplied by the
' caller. The markup settings are copied from the row unchanged, with database NULLs kept as
' Nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory

    <Serializable()>
    Public NotInheritable Class ProductPriceDetailInfo

        Inherits CalvefenReadOnlyBase(Of ProductPriceDetailInfo)

#Region " Attributes "

        ''' <summary>
        ''' Filled from the row's PriceScaleId column, so Id identifies the price scale.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxInclusiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TaxInclusive)
        Public ReadOnly Property TaxInclusive() As Boolean
            Get
                Return GetProperty(_TaxInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stores the tax-exclusive amount. Price returns either amount according to TaxInclusive.
        ''' </summary>
        Private Shared ReadOnly _ExclusiveChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusiveCharge)
        ''' <summary>
        ''' Worked out on each read rather than stored: True for TaxInclusive returns
        ''' InclusiveCharge and False returns ExclusiveCharge, which is why Child_Fetch loads both
        ''' charges.
        ''' </summary>
        Public ReadOnly Property Price() As Decimal
            Get
                If Me.TaxInclusive Then
                    Return Me.InclusiveCharge
                Else
                    Return Me.ExclusiveCharge
                End If
            End Get
        End Property

        Public ReadOnly Property ExclusiveCharge() As Decimal
            Get
                Return GetProperty(_ExclusiveChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _InclusiveChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusiveCharge)
        Public ReadOnly Property InclusiveCharge() As Decimal
            Get
                Return GetProperty(_InclusiveChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the row's TaxCodeId column, separately from the tax code used to compute
        ''' InclusiveCharge, which comes from the caller's TaxCodeId argument or the default taxable
        ''' code.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)
        Public ReadOnly Property UseMarkupPercentage() As Boolean
            Get
                Return GetProperty(_UseMarkupPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)
        Public ReadOnly Property UseMarkupRange() As Boolean
            Get
                Return GetProperty(_UseMarkupRangeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable so a row with no costing method stays Nothing instead of taking the
        ''' enumeration's zero value.
        ''' </summary>
        Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of Nullable(Of Enumerations.MarkupCostingMethod)) = RegisterProperty(Of Nullable(Of Enumerations.MarkupCostingMethod))(Function(c) c.MarkupCostingMethod)
        Public ReadOnly Property MarkupCostingMethod() As Nullable(Of Enumerations.MarkupCostingMethod)
            Get
                Return GetProperty(_MarkupCostingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MarkupPercentage)
        Public ReadOnly Property MarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MinimumMarkupPercentage)
        Public ReadOnly Property MinimumMarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MinimumMarkupPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumMarkupPercentage)
        Public ReadOnly Property MaximumMarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MaximumMarkupPercentageProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances are created only by the data portal through GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A TaxCodeId of 0, the default, makes the tax calculation use the configured taxable tax
        ''' code; taxInclusive only decides which charge Price reports and does not change either
        ''' stored amount.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal UnitOfMeasureFactor As Decimal, ByVal taxInclusive As Boolean, Optional ByVal TaxCodeId As Integer = 0) As ProductPriceDetailInfo
            Return DataPortal.FetchChild(Of ProductPriceDetailInfo)(dr, UnitOfMeasureFactor, taxInclusive, TaxCodeId)
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal UnitOfMeasureFactor As Decimal, ByVal taxInclusive As Boolean, ByVal TaxCodeId As Integer)
            With edr
                ' A zero factor is treated as one, so a missing unit-of-measure factor leaves
                ' prices unscaled instead of zeroing both charges.
                If UnitOfMeasureFactor = 0 Then _
                    UnitOfMeasureFactor = 1

                Me.LoadProperty(_IdProperty, .GetInteger("PriceScaleId"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_TaxInclusiveProperty, taxInclusive)
                ' Stored Price times the factor, rounded to the sales price precision; e.g. Price
                ' 2.345, factor 12 and precision 2 give 28.14.
                Me.LoadProperty(_ExclusiveChargeProperty, Math.Round(.GetDecimal("Price") * UnitOfMeasureFactor, DefaultManager.GetManager.IC.SalesPricePrecision))
                ' Tax is calculated on the unscaled Price at full decimal precision and added to
                ' Price, and the sum is then scaled and rounded once at the end; e.g. Price 10, a
                ' reported total tax of 1.5, factor 6 and precision 2 give 69.00, while
                ' ExclusiveCharge is 60.00.
                Me.LoadProperty(_InclusiveChargeProperty, Math.Round((.GetDecimal("Price") + Core.Transaction.TaxEngine.CalculateExclusiveTax(.GetDecimal("Price"), Convert.ToInt32(IIf(TaxCodeId = 0, DefaultManager.GetManager.DR.TaxableTaxCode, TaxCodeId)), Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax) * UnitOfMeasureFactor, DefaultManager.GetManager.IC.SalesPricePrecision))
                Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                Me.LoadProperty(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))

                ' The column is tested for NULL first so GetEnum is only asked to convert an
                ' actual value.
                If .GetNullableInteger("MarkupCostingMethodId").HasValue Then
                    Me.LoadProperty(_MarkupCostingMethodProperty, .GetEnum(Of Enumerations.MarkupCostingMethod)("MarkupCostingMethodId"))
                Else
                    Me.LoadProperty(_MarkupCostingMethodProperty, Nothing)
                End If

                ' The markup percentage and its minimum and maximum are passed through as read;
                ' nothing here checks that they agree with UseMarkupPercentage or UseMarkupRange.
                Me.LoadProperty(_MarkupPercentageProperty, .GetNullableDecimal("MarkupPercentage"))
                Me.LoadProperty(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
                Me.LoadProperty(_MinimumMarkupPercentageProperty, .GetNullableDecimal("MinimumMarkupPercentage"))
                Me.LoadProperty(_MaximumMarkupPercentageProperty, .GetNullableDecimal("MaximumMarkupPercentage"))
            End With
        End Sub

#End Region

    End Class

End Namespace
