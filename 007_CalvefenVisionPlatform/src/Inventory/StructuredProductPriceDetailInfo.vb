' Holds one read-only price-scale row for a structured product. It is built from a data reader row
' plus three values the caller supplies: a unit-of-measure factor, a tax-inclusive flag and an
' optional tax code. GetObject hands those values to the CSLA data portal, which runs Child_Fetch.
' Child_Fetch copies the row's columns into the registered properties with LoadProperty and also
' derives a tax-exclusive and a tax-inclusive charge, both scaled by the factor. Each getter reads
' back through GetProperty, and Price picks one of the two charges using the caller's flag.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class StructuredProductPriceDetailInfo
        Inherits CalvefenReadOnlyBase(Of StructuredProductPriceDetailInfo)

#Region " Attributes "

        ''' <summary>
        ''' Each PropertyInfo registers a managed CSLA property; the getters below read through
        ''' these, and Child_Fetch is where they are filled with LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _TaxInclusiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TaxInclusive)
        Private Shared ReadOnly _ExclusiveChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusiveCharge)
        Private Shared ReadOnly _InclusiveChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusiveCharge)
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)

        ''' <summary>
        ''' The markup settings are copied straight from the row; the three percentages and the
        ''' costing method stay Nothing when their columns are null.
        ''' </summary>
        Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)
        Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)
        Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of Nullable(Of Enumerations.MarkupCostingMethod)) = RegisterProperty(Of Nullable(Of Enumerations.MarkupCostingMethod))(Function(c) c.MarkupCostingMethod)
        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MarkupPercentage)
        Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MinimumMarkupPercentage)
        Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumMarkupPercentage)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Id holds the row's PriceScaleId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Public ReadOnly Property TaxInclusive() As Boolean
            Get
                Return GetProperty(_TaxInclusiveProperty)
            End Get
        End Property
        ''' <summary>
        ''' Price is chosen by the taxInclusive argument given at fetch time, not by any column;
        ''' with that flag True and charges of 120 exclusive and 138 inclusive it returns 138.
        ''' </summary>
        Public ReadOnly Property Price() As Decimal
            Get
                Return If(TaxInclusive, InclusiveCharge, ExclusiveCharge)
            End Get
        End Property
        Public ReadOnly Property ExclusiveCharge() As Decimal
            Get
                Return GetProperty(_ExclusiveChargeProperty)
            End Get
        End Property
        Public ReadOnly Property InclusiveCharge() As Decimal
            Get
                Return GetProperty(_InclusiveChargeProperty)
            End Get
        End Property
        ''' <summary>
        ''' TaxCode is the row's own TaxCodeId column and can differ from the TaxCodeId argument
        ''' that was used to compute InclusiveCharge.
        ''' </summary>
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Public ReadOnly Property UseMarkupPercentage() As Boolean
            Get
                Return GetProperty(_UseMarkupPercentageProperty)
            End Get
        End Property
        Public ReadOnly Property UseMarkupRange() As Boolean
            Get
                Return GetProperty(_UseMarkupRangeProperty)
            End Get
        End Property 'UseMarkupRange
        Public ReadOnly Property MarkupCostingMethod() As Nullable(Of Enumerations.MarkupCostingMethod)
            Get
                Return GetProperty(_MarkupCostingMethodProperty)
            End Get
        End Property 'MarkupCostingMethod
        Public ReadOnly Property MarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
        End Property 'MarkupPercentage
        Public ReadOnly Property MinimumMarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MinimumMarkupPercentageProperty)
            End Get
        End Property 'MinimumMarkupPercentage
        Public ReadOnly Property MaximumMarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MaximumMarkupPercentageProperty)
            End Get
        End Property 'MaximumMarkupPercentage

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory method
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' TaxCodeId defaults to 0, which Child_Fetch replaces with the default taxable tax code;
        ''' the array elements must keep the order and types of Child_Fetch's parameters for the
        ''' data portal to match them.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal UnitOfMeasureFactor As Decimal, ByVal taxInclusive As Boolean, Optional ByVal TaxCodeId As Integer = 0) As StructuredProductPriceDetailInfo
            Return DataPortal.FetchChild(Of StructuredProductPriceDetailInfo)(New Object() {dr, UnitOfMeasureFactor, taxInclusive, TaxCodeId})
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal UnitOfMeasureFactor As Decimal, ByVal taxInclusive As Boolean, ByVal TaxCodeId As Integer)

            With edr

                'Ensure the Unit Of Measure Factor has been defined
                If UnitOfMeasureFactor = 0 Then
                    ' A factor of 0 would zero both charges, so it is treated as 1, leaving the
                    ' stored price unscaled.
                    UnitOfMeasureFactor = 1
                End If

                LoadProperty(_IdProperty, .GetInteger("PriceScaleId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxInclusiveProperty, taxInclusive)
                ' The raw Price is multiplied by the factor and then rounded to the sales price
                ' precision from the IC settings; e.g. a price of 10 with a factor of 12 gives
                ' 120.
                LoadProperty(_ExclusiveChargeProperty, Decimal.Round(.GetDecimal("Price") * UnitOfMeasureFactor, DefaultManager.GetManager.IC.SalesPricePrecision))
                ' Tax is computed on the unscaled price at the maximum decimal precision and added
                ' to it, and only then is the sum scaled and rounded; e.g. a price of 10, a total
                ' tax of 1.5 from the tax engine and a factor of 12 give (10 + 1.5) × 12 = 138. A
                ' TaxCodeId of 0 falls back to the DR default taxable tax code.
                LoadProperty(_InclusiveChargeProperty, Decimal.Round((.GetDecimal("Price") + Core.Transaction.TaxEngine.CalculateExclusiveTax(.GetDecimal("Price"), Convert.ToInt32(IIf(TaxCodeId = 0, DefaultManager.GetManager.DR.TaxableTaxCode, TaxCodeId)), Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax) * UnitOfMeasureFactor, DefaultManager.GetManager.IC.SalesPricePrecision))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))
                ' The costing method is read as an enum only when the column is non-null;
                ' otherwise an explicitly typed Nothing is loaded, so the property is left with no
                ' value.
                If .GetNullableInteger("MarkupCostingMethodId").HasValue Then
                    LoadProperty(_MarkupCostingMethodProperty, .GetEnum(Of Enumerations.MarkupCostingMethod)("MarkupCostingMethodId"))
                Else
                    LoadProperty(_MarkupCostingMethodProperty, CType(Nothing, Nullable(Of Enumerations.MarkupCostingMethod)))
                End If 'Markup Costing Method
                LoadProperty(_MarkupPercentageProperty, .GetNullableDecimal("MarkupPercentage"))
                LoadProperty(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
                LoadProperty(_MinimumMarkupPercentageProperty, .GetNullableDecimal("MinimumMarkupPercentage"))
                LoadProperty(_MaximumMarkupPercentageProperty, .GetNullableDecimal("MaximumMarkupPercentage"))

            End With

        End Sub

#End Region

    End Class

End Namespace
