' Computes the tax owed on an amount for a tax code and for every base tax chained to it through
' BaseTaxId. It works either on top of a tax-exclusive amount or extracted from a tax-inclusive
' one, using a shared, periodically refreshed list of active tax codes. Each public entry point
' refreshes the list if it is stale, then hands a fresh TaxResult to a private recursive overload.
' That overload looks up the code, applies its threshold and rate, records a TaxDetail, and
' recurses into the base code. How a code and its base interact depends on CalculationOrder:
' top-down, bottom-up, or a compounding default.
Option Infer On

Imports Calvefen.Vision.Platform.Common

Namespace Core.Transaction

    Public Class TaxEngine

        ''' <summary>
        ''' Active tax codes shared by all calls; the Where filter is deferred, so it re-runs over
        ''' the collection GetList returned at assignment each time the list is enumerated.
        ''' </summary>
        Private Shared TaxList As IEnumerable(Of TaxCodeInfo)
        Private Shared RefreshTime As Date

        ''' <summary>
        ''' Loads the list once, before any shared member runs, so lookups never see an unset list.
        ''' </summary>
        Shared Sub New()
            TaxList = TaxCodeInfoList.GetList.Where(Function(p) p.Active = True)
            RefreshTime = Date.Now
        End Sub

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reloads when forced or when more than 20 minutes have passed since the last load; e.g. a
        ''' call 15 minutes after loading keeps the list, one 21 minutes after reloads it.
        ''' </summary>
        Public Shared Sub RefreshTaxList(ByVal Forced As Boolean)
            If Forced OrElse (Date.Now - RefreshTime).TotalMinutes > 20 Then
                TaxList = TaxCodeInfoList.GetList.Where(Function(p) p.Active = True)
                RefreshTime = Date.Now
            End If
        End Sub

        ''' <summary>
        ''' Tax added on top of ExclusiveAmount, each amount rounded to Precision decimals.
        ''' </summary>
        Public Shared Function CalculateExclusiveTax(ByVal ExclusiveAmount As Decimal, ByVal TaxCodeId As Integer, ByVal Precision As Integer) As TaxResult
            RefreshTaxList(False)
            Return CalculateExclusiveTax(ExclusiveAmount, TaxCodeId, New TaxResult, Precision)
        End Function

        Private Shared Function CalculateExclusiveTax(ByVal ExclusiveAmount As Decimal, ByVal TaxCodeId As Integer, ByVal Taxes As TaxResult, ByVal Precision As Integer) As TaxResult
            ' An unknown or inactive code adds nothing, which is also how recursion stops once a
            ' chain reaches a code not in the list.
            Dim TaxCodeInfo = TaxList.FirstOrDefault(Function(obj) obj.Id = TaxCodeId)

            'Get the Rate
            If TaxCodeInfo Is Nothing Then Return Taxes

            ' Threshold is compared against the magnitude, so negative amounts are taxed as the
            ' mirror of positive ones.
            Dim Sign = If(ExclusiveAmount >= 0, 1, -1)

            ' Only the part above Threshold is taxable; e.g. Threshold 100 and amount -250 give
            ' magnitude 250, so 150 is taxable and the result is -150, while an amount of 80 gives
            ' 0.
            Dim TaxableAmount = If((TaxCodeInfo.Threshold <= (ExclusiveAmount * Sign)), ((ExclusiveAmount * Sign) - TaxCodeInfo.Threshold), 0) * Sign

            ' With no active base tax: tax = taxable × rate / 100, rounded half away from zero;
            ' e.g. taxable 150 at rate 5 gives 7.5, which rounds to 8 at Precision 0.
            If Not TaxList.Any(Function(obj) obj.Id = TaxCodeInfo.BaseTaxId) Then 'Does not have a base tax
                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), TaxableAmount)
                Return Taxes
            End If

            ' Top-down: this code and its base are each taxed independently on the same exclusive
            ' amount.
            If TaxCodeInfo.CalculationOrder = TaxCode.TaxCalculationOrder.TopDown Then
                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), TaxableAmount)
                Return CalculateExclusiveTax(ExclusiveAmount, TaxCodeInfo.BaseTaxId, Taxes, Precision)
            ElseIf TaxCodeInfo.CalculationOrder = TaxCode.TaxCalculationOrder.BottomUp Then

                ' Bottom-up: the base tax is computed into a separate fresh result and folded into
                ' this code's base, and it is then recorded in Taxes by the recursion below. E.g.
                ' amount 100 with a 5% base gives base tax 5, so at threshold 0 a 10% code is
                ' charged 10.5.
                Dim baseTax = CalculateExclusiveTax(ExclusiveAmount, TaxCodeInfo.BaseTaxId, Precision).TotalTax * Sign
                TaxableAmount = If(TaxCodeInfo.Threshold <= ((ExclusiveAmount * Sign) + baseTax), (((ExclusiveAmount * Sign) + baseTax) - TaxCodeInfo.Threshold), 0) * Sign 'added basetax

                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), TaxableAmount)
                Return CalculateExclusiveTax(ExclusiveAmount, TaxCodeInfo.BaseTaxId, Taxes, Precision)
            Else
                ' Compounding default: this code's tax is added to the amount the base tax sees;
                ' e.g. 100 at 10% gives 10, then a 5% base is charged on 110, giving 5.5.
                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), TaxableAmount)
                Return CalculateExclusiveTax(ExclusiveAmount + Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), TaxCodeInfo.BaseTaxId, Taxes, Precision)
            End If
        End Function

        ''' <summary>
        ''' Tax contained within InclusiveAmount, each amount rounded to Precision decimals.
        ''' </summary>
        Public Shared Function CalculateInclusiveTax(ByVal InclusiveAmount As Decimal, ByVal TaxCodeId As Integer, ByVal Precision As Integer) As TaxResult
            RefreshTaxList(False)
            Return CalculateInclusiveTax(InclusiveAmount, TaxCodeId, New TaxResult, Precision)
        End Function

        Private Shared Function CalculateInclusiveTax(ByVal InclusiveAmount As Decimal, ByVal TaxCodeId As Integer, ByVal Taxes As TaxResult, ByVal Precision As Integer) As TaxResult
            Dim TaxCodeInfo = TaxList.FirstOrDefault(Function(obj) obj.Id = TaxCodeId)

            'Get the Rate
            If TaxCodeInfo Is Nothing Then Return Taxes

            Dim Sign = If(InclusiveAmount >= 0, 1, -1)

            ' Net amount = inclusive / (1 + rate/100), then the threshold is applied; e.g. 110 at
            ' rate 10 gives net 100, and a threshold of 20 leaves 80 taxable.
            Dim TaxableAmount = If((TaxCodeInfo.Threshold <= (InclusiveAmount / (1 + (TaxCodeInfo.Rate / 100)) * Sign)), ((InclusiveAmount / (1 + (TaxCodeInfo.Rate / 100)) * Sign) - TaxCodeInfo.Threshold), 0) * Sign

            If Not TaxList.Any(Function(obj) obj.Id = TaxCodeInfo.BaseTaxId) Then 'Does not have a base tax
                ' Unlike the exclusive path, the recorded taxable amount is also rounded here.
                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), Math.Round((TaxableAmount), Precision, MidpointRounding.AwayFromZero))
                Return Taxes
            End If

            If TaxCodeInfo.CalculationOrder = TaxCode.TaxCalculationOrder.TopDown Then
                Dim BaseTaxCodeInfo = TaxList.FirstOrDefault(Function(obj) obj.Id = TaxCodeInfo.BaseTaxId)


                If BaseTaxCodeInfo IsNot Nothing Then
                    ' Both rates apply to the same net, so inclusive = net × (1 + r/100 + b/100) −
                    ' threshold × r/100, solved for net; e.g. 115 with r 10, b 5 and threshold 0
                    ' gives 115 / 1.15 = 100.
                    Dim ExclusiveAmount As Decimal = (InclusiveAmount + (((TaxCodeInfo.Threshold * Sign) * TaxCodeInfo.Rate) / 100)) / ((1 + (TaxCodeInfo.Rate / 100)) + (BaseTaxCodeInfo.Rate / 100))

                    'Adjust the exclusive amount in case it does not meet the threshold
                    If ExclusiveAmount * Sign < TaxCodeInfo.Threshold Then ExclusiveAmount = InclusiveAmount / (1 + (BaseTaxCodeInfo.Rate / 100))

                    ' Taxable amount recomputed from the solved net; the base tax is then charged
                    ' exclusively on that net.
                    TaxableAmount = If((TaxCodeInfo.Threshold <= (ExclusiveAmount * Sign)), ((ExclusiveAmount * Sign) - TaxCodeInfo.Threshold), 0) * Sign
                    Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), Math.Round((TaxableAmount), Precision, MidpointRounding.AwayFromZero))

                    Return CalculateExclusiveTax(ExclusiveAmount, TaxCodeInfo.BaseTaxId, Taxes, Precision)
                Else
                    Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), Math.Round((TaxableAmount), Precision, MidpointRounding.AwayFromZero))
                    Return CalculateInclusiveTax(InclusiveAmount, TaxCodeInfo.BaseTaxId, Taxes, Precision)
                End If

            ElseIf TaxCodeInfo.CalculationOrder = TaxCode.TaxCalculationOrder.BottomUp Then
                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), Math.Round((TaxableAmount), Precision, MidpointRounding.AwayFromZero))
                ' Bottom-up: this code's taxable amount becomes the inclusive amount the base tax
                ' is extracted from; e.g. 121 at 10% gives 110, and a 10% base extracts 10 from
                ' it, leaving net 100.
                Return CalculateInclusiveTax(TaxableAmount, TaxCodeInfo.BaseTaxId, Taxes, Precision)
            Else
                ' Default: the base tax is extracted first from the full amount, then everything
                ' already in Taxes is subtracted before extracting this code's tax from what
                ' remains.
                If TaxList.FirstOrDefault(Function(obj) obj.Id = TaxCodeInfo.BaseTaxId) IsNot Nothing Then  'Has Base Tax
                    Taxes = CalculateInclusiveTax(InclusiveAmount, TaxCodeInfo.BaseTaxId, Taxes, Precision)
                End If
                InclusiveAmount = (InclusiveAmount - Taxes.TotalTax)

                TaxableAmount = If((TaxCodeInfo.Threshold <= (InclusiveAmount / (1 + (TaxCodeInfo.Rate / 100)) * Sign)), ((InclusiveAmount / (1 + (TaxCodeInfo.Rate / 100)) * Sign) - TaxCodeInfo.Threshold), 0) * Sign
                Taxes.AddTax(TaxCodeId, Math.Round((TaxableAmount * TaxCodeInfo.Rate) / 100, Precision, MidpointRounding.AwayFromZero), Math.Round((TaxableAmount), Precision, MidpointRounding.AwayFromZero))
                Return Taxes
            End If

        End Function

        ''' <summary>
        ''' Dictionary.Add throws ArgumentException if two active codes share an Id.
        ''' </summary>
        Private Shared Function GetTaxList() As Dictionary(Of Integer, TaxCodeInfo)
            Dim result As New Dictionary(Of Integer, TaxCodeInfo)
            Dim activeTaxes As IEnumerable(Of TaxCodeInfo) = TaxCodeInfoList.GetList.Where(Function(p) p.Active = True)
            For Each info In activeTaxes
                result.Add(info.Id, info)
            Next
            Return result
        End Function

#Region "TaxResult"

        ''' <summary>
        ''' Accumulates one TaxDetail per charged code and keeps TotalTax equal to the sum of their
        ''' amounts.
        ''' </summary>
        <Serializable()> _
        Public Class TaxResult
            Inherits Object

            Private _totalTax As Decimal
            Private _taxList As New List(Of TaxDetail)

            Public ReadOnly Property TotalTax() As Decimal
                Get
                    Return _totalTax
                End Get
            End Property

            Public ReadOnly Property TaxList() As List(Of TaxDetail)
                Get
                    Return _taxList
                End Get
            End Property

            ''' <summary>
            ''' Puts the whole Variance on the first entry whose tax is non-zero and for which
            ''' TaxAmount − Variance ≥ 0. E.g. with entries 0, 3 and 10 and a Variance of 5, the 0
            ''' and the 3 are skipped and the 10 becomes 15. If no entry qualifies, nothing changes.
            ''' </summary>
            Friend Sub AddTaxVariance(ByVal Variance As Decimal)
                If Variance = 0 Then Exit Sub
                For i = 0 To TaxList.Count - 1
                    If TaxList.Item(i).TaxAmount <> 0 And (TaxList.Item(i).TaxAmount - Variance >= 0) Then
                        _taxList(i).AddTaxVariance(Variance)
                        _totalTax += Variance
                        Exit Sub
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Entries where both amounts are zero are dropped, so a code whose amount falls below
            ''' its threshold leaves no detail.
            ''' </summary>
            Public Sub AddTax(ByVal TaxCodeId As Integer, ByVal TaxAmount As Decimal, ByVal TaxableAmount As Decimal)
                If TaxAmount <> 0 OrElse TaxableAmount <> 0 Then
                    _totalTax += TaxAmount
                    _taxList.Add(New TaxDetail(TaxCodeId, TaxAmount, TaxableAmount))
                End If

            End Sub

            Public Sub New()
            End Sub

        End Class

#End Region

        ''' <summary>
        ''' One code's share of a TaxResult; only AddTaxVariance changes it after construction.
        ''' </summary>
        <Serializable()> _
        Public Class TaxDetail
            Private _TaxCodeId As Integer
            Private _TaxAmount As Decimal
            Private _TaxableAmount As Decimal

            Public ReadOnly Property TaxCodeId() As Integer
                Get
                    Return _TaxCodeId
                End Get
            End Property

            Public ReadOnly Property TaxAmount() As Decimal
                Get
                    Return _TaxAmount
                End Get
            End Property

            Public ReadOnly Property TaxableAmount() As Decimal
                Get
                    Return _TaxableAmount
                End Get
            End Property

            Friend Sub AddTaxVariance(ByVal Variance As Decimal)
                _TaxAmount += Variance
            End Sub

            Public Sub New(ByVal taxCodeId As Integer, ByVal TaxAmount As Decimal, ByVal TaxableAmount As Decimal)
                _TaxCodeId = taxCodeId
                _TaxAmount = TaxAmount
                _TaxableAmount = TaxableAmount
            End Sub

        End Class

    End Class

End Namespace
