' Holds one suggested order header's supplier, order value, weight and volume, together with a
' list of candidate top-up lines. From these it works out how far the order falls short of the
' supplier's minimum order value and free-freight value. Figures copied in the constructor stay
' fixed, while top-up value, weight and volume are summed from the lines on every read.
' GenerateMinimumOrderValue and GenerateFreeFreightValue walk the lines in order and set
' QuantityToOrder on unselected lines whose StockFactor is at most 3. Each walk stops at the first
' line whose quantity alone covers the remaining shortfall. Weight and volume totals convert each
' part into the default units from Defaults before adding.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Transaction

    <Serializable()> _
    Partial Public NotInheritable Class PurchaseOrderHeaderTopUp


        ''' <summary>
        ''' Header figures are read once, so later changes to the source's totals do not show here.
        ''' The lines are kept as the list passed in. source.RootParent must be set for Defaults to
        ''' be read.
        ''' </summary>
        Public Sub New(ByVal source As PurchaseOrderHeaderSuggest, ByVal TopUpLines As PurchaseOrderLineSuggestList)

            _SupplierId = source.SupplierId
            _SupplierCode = source.SupplierCode
            _SupplierName = source.SupplierName
            _Defaults = source.RootParent.Defaults
            _MinimumOrderValue = source.MinimumOrderValue
            _MinimumFreeFreightOrderValue = source.MinimumFreeFreightOrderValue
            _OrderValue = source.TotalOrderValue
            _OrderWeight = source.TotalWeight
            _OrderVolume = source.TotalVolume
            _TopUpLines = TopUpLines

        End Sub

        Private _SupplierId As Integer
        Private _SupplierCode As String
        Private _SupplierName As String
        Private _Defaults As DefaultManager

        Private _MinimumOrderValue As Decimal
        Private _MinimumFreeFreightOrderValue As Decimal
        Private _OrderValue As Decimal
        Private _OrderWeight As UnitManagement.Mass
        Private _OrderVolume As UnitManagement.Volume
        Private _TopUpLines As PurchaseOrderLineSuggestList


        Public ReadOnly Property SupplierId() As Integer
            Get
                Return _SupplierId
            End Get
        End Property

        Public ReadOnly Property SupplierCode() As String
            Get
                Return _SupplierCode
            End Get
        End Property

        Public ReadOnly Property SupplierName() As String
            Get
                Return _SupplierName
            End Get
        End Property

        Public ReadOnly Property Defaults() As DefaultManager
            Get
                Return _Defaults
            End Get
        End Property

        Public ReadOnly Property MinimumOrderValue() As Decimal
            Get
                Return _MinimumOrderValue
            End Get
        End Property

        ''' <summary>
        ''' Counts the top-up lines, while MinimumOrderValueRequired below uses only the original
        ''' order. For example, with a minimum of 500, an order of 300 and top-up lines worth 150,
        ''' Required is 200 and Shortfall is 50.
        ''' </summary>
        Public ReadOnly Property MinimumOrderValueShortfall() As Decimal
            Get
                If TotalOrderValue >= MinimumOrderValue Then
                    Return 0
                End If
                Return MinimumOrderValue - TotalOrderValue
            End Get
        End Property

        Public ReadOnly Property MinimumOrderValueRequired() As Decimal
            Get
                If OrderValue >= MinimumOrderValue Then
                    Return 0
                End If
                Return MinimumOrderValue - OrderValue
            End Get
        End Property

        Public ReadOnly Property MinimumFreeFreightOrderValue() As Decimal
            Get
                Return _MinimumFreeFreightOrderValue
            End Get
        End Property

        ''' <summary>
        ''' The free-freight counterpart of MinimumOrderValueShortfall, including the top-up lines;
        ''' the Required version below uses only the original order.
        ''' </summary>
        Public ReadOnly Property MinimumFreeFreightOrderValueShortfall() As Decimal
            Get
                If TotalOrderValue >= MinimumFreeFreightOrderValue Then
                    Return 0
                End If
                Return MinimumFreeFreightOrderValue - TotalOrderValue
            End Get
        End Property

        Public ReadOnly Property MinimumFreeFreightOrderValueRequired() As Decimal
            Get
                If OrderValue >= MinimumFreeFreightOrderValue Then
                    Return 0
                End If
                Return MinimumFreeFreightOrderValue - OrderValue
            End Get
        End Property

        Public ReadOnly Property OrderValue() As Decimal
            Get
                Return _OrderValue
            End Get
        End Property

        ''' <summary>
        ''' Sums CostExclusive over every line, selected or not, and recomputes it on each read.
        ''' </summary>
        Public ReadOnly Property TopUpOrderValue() As Decimal
            Get
                Return Me.TopUpLines.Sum(Function(obj) obj.CostExclusive)
            End Get
        End Property

        Public ReadOnly Property TotalOrderValue() As Decimal
            Get
                Return OrderValue + TopUpOrderValue
            End Get
        End Property

        Public ReadOnly Property OrderWeight() As UnitManagement.Mass
            Get
                Return _OrderWeight
            End Get
        End Property

        ''' <summary>
        ''' The weight of the top-up lines, in the default mass unit.
        ''' </summary>
        Public ReadOnly Property TopUpWeight() As UnitManagement.Mass
            Get
                ' Each line is converted from its own measure before summing, so lines may use
                ' mixed units.
                Return New UnitManagement.Mass() With {.Value = TopUpLines.Sum(Function(obj) UnitManagement.Units.Mass.Convert(obj.TotalWeight.Value, obj.TotalWeight.Measure, Defaults.IC.MassUnit)), .Measure = Defaults.IC.MassUnit}
            End Get
        End Property

        ''' <summary>
        ''' The volume of the top-up lines, in the default volume unit.
        ''' </summary>
        Public ReadOnly Property TopUpVolume() As UnitManagement.Volume
            Get
                Return New UnitManagement.Volume() With {.Value = TopUpLines.Sum(Function(obj) UnitManagement.Units.Volume.Convert(obj.TotalVolume.Value, obj.TotalVolume.Measure, Defaults.IC.VolumeUnit)), .Measure = Defaults.IC.VolumeUnit}
            End Get
        End Property

        Public ReadOnly Property TotalWeight() As UnitManagement.Mass
            Get
                ' Both parts are converted to the default mass unit, added, and then rounded to
                ' four decimals with midpoints away from zero.
                Return New UnitManagement.Mass() With {.Value = Math.Round(UnitManagement.Units.Mass.Convert(OrderWeight.Value, OrderWeight.Measure, Defaults.IC.MassUnit) + UnitManagement.Units.Mass.Convert(TopUpWeight.Value, TopUpWeight.Measure, Defaults.IC.MassUnit), 4, MidpointRounding.AwayFromZero), .Measure = Defaults.IC.MassUnit}
            End Get
        End Property

        Public ReadOnly Property OrderVolume() As UnitManagement.Volume
            Get
                Return _OrderVolume
            End Get
        End Property

        Public ReadOnly Property TotalVolume() As UnitManagement.Volume
            Get
                ' Same steps as TotalWeight, using the default volume unit.
                Return New UnitManagement.Volume() With {.Value = Math.Round(UnitManagement.Units.Volume.Convert(OrderVolume.Value, OrderVolume.Measure, Defaults.IC.VolumeUnit) + UnitManagement.Units.Volume.Convert(TopUpVolume.Value, TopUpVolume.Measure, Defaults.IC.VolumeUnit), 4, MidpointRounding.AwayFromZero), .Measure = Defaults.IC.VolumeUnit}
            End Get
        End Property

        ''' <summary>
        ''' Counts only selected lines, unlike TopUpOrderValue, which sums every line.
        ''' </summary>
        Public ReadOnly Property HasTopUp() As Boolean
            Get
                Return TopUpLines.Any(Function(obj) obj.Selected)
            End Get
        End Property

        Public ReadOnly Property TopUpLines() As PurchaseOrderLineSuggestList
            Get
                Return _TopUpLines
            End Get
        End Property

        ''' <summary>
        ''' Walks the lines in list order and stops at the first line that reports the shortfall
        ''' covered. Lines already visited keep the quantities set on them. An empty list does
        ''' nothing.
        ''' </summary>
        Public Sub GenerateMinimumOrderValue()

            If TopUpLines.Count > 0 Then

                For Each loopLine In TopUpLines

                    If GenerateMinimumOrderValue(loopLine) Then
                        Exit For
                    End If

                Next

            End If

        End Sub

        ' return true if we meet value test ...
        Private Function GenerateMinimumOrderValue(ByVal line As PurchaseOrderLineSuggest) As Boolean

            ' The shortfall is read afresh from TotalOrderValue on each call. Stock factors map to
            ' months of stock as follows: 0 gives 3, up to 1 gives 2, and up to 3 gives 1. For
            ' example, StockPerMonth 10, unit cost 5, factor 1 and StockFactor 0 give 3 months and
            ' a value of floor(50/1)*3 = 150.
            Dim remaining = Me.MinimumOrderValueShortfall
            Dim monthsOfStock = 0

            If remaining > 0 AndAlso
                Not line.Selected AndAlso
                line.StockFactor <= 3 Then

                monthsOfStock = If(
                    line.StockFactor = 0, 3, _
                    If(line.StockFactor <= 1, 2, 1))
                ' The floor applies to one month's value before it is multiplied by the months.
                Dim monthsOfStockValue = Math.Floor((line.StockPerMonth * line.UnitCostExclusive) / (line.UnitOfMeasureFactor)) * monthsOfStock

                If monthsOfStockValue <= remaining Then

                    ' The full months of stock fit within what remains. With the example, the
                    ' quantity is ceiling(10/1)*3 = 30, and False lets the walk go on to the next
                    ' line.
                    line.QuantityToOrder = Math.Ceiling(line.StockPerMonth / line.UnitOfMeasureFactor) * monthsOfStock
                    Return False

                ElseIf monthsOfStockValue > remaining Then

                    ' Orders only enough to cover what remains, at the per-unit cost. If 120
                    ' remained in the example, the quantity would be ceiling(120/(5/1)) = 24, and
                    ' True ends the walk.
                    line.QuantityToOrder = Math.Ceiling(remaining / (line.UnitCostExclusive / line.UnitOfMeasureFactor))
                    Return True

                End If

            End If

            ' True also comes back when nothing is left to cover. A line skipped for being already
            ' selected or for StockFactor above 3 returns False so the caller moves on.
            Return remaining <= 0

        End Function

        ''' <summary>
        ''' Same walk as GenerateMinimumOrderValue, but measured against the free-freight shortfall.
        ''' </summary>
        Public Sub GenerateFreeFreightValue()

            If TopUpLines.Count > 0 Then

                For Each loopLine In TopUpLines

                    If GenerateFreeFreightValue(loopLine) Then
                        Exit For
                    End If

                Next

            End If

        End Sub

        Private Function GenerateFreeFreightValue(ByVal line As PurchaseOrderLineSuggest) As Boolean

            ' Mirrors the minimum-order helper step for step, using
            ' MinimumFreeFreightOrderValueShortfall, which is read fresh on each call.
            Dim remaining = Me.MinimumFreeFreightOrderValueShortfall
            Dim monthsOfStock = 0

            If remaining > 0 AndAlso
                Not line.Selected AndAlso
                line.StockFactor <= 3 Then

                monthsOfStock = If(
                    line.StockFactor = 0, 3, _
                    If(line.StockFactor <= 1, 2, 1))
                Dim monthsOfStockValue = Math.Floor((line.StockPerMonth * line.UnitCostExclusive) / (line.UnitOfMeasureFactor)) * monthsOfStock

                If monthsOfStockValue <= remaining Then

                    line.QuantityToOrder = Math.Ceiling(line.StockPerMonth / line.UnitOfMeasureFactor) * monthsOfStock
                    Return False

                ElseIf monthsOfStockValue > remaining Then

                    line.QuantityToOrder = Math.Ceiling(remaining / (line.UnitCostExclusive / line.UnitOfMeasureFactor))
                    Return True

                End If

            End If

            ' True when nothing is left to cover. A line skipped for being selected or for a
            ' StockFactor above 3 returns False so the walk continues.
            Return remaining <= 0


        End Function

    End Class

End Namespace
