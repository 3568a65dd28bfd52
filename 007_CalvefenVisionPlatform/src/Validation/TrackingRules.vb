' Rule methods for tracking transaction lines; each takes the line and rule arguments and returns
' False with a description when the rule is broken. Each one first passes lines that need no
' checking: lines under a processed parent that disallows writes after processing, and stocktake
' or stock transfer lines not included in that operation. Four methods check license rights,
' quantity against assigned serial or lot numbers, duplicate serial numbers, and error rules on
' tracking entries. UpdateTrackingDetails and UpdateQuantity only cause side effects and always
' pass.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Inventory.Transaction


Namespace Validation

    Public Class TrackingRules

        ''' <summary>
        ''' Serial rights are checked before lot rights, so a product tracked both ways that lacks
        ''' both rights reports only the serial message. The casts require the line to implement
        ''' IProductDetail and its parent IProcessable, or an InvalidCastException is thrown.
        ''' </summary>
        Friend Shared Function HasValidLicense(target As ITrackingTransactionLine, ByVal e As RuleArgs) As Boolean
            'if component has already been deleted do not revalidate
            If target.TransactionParent IsNot Nothing AndAlso
               DirectCast(target.TransactionParent, Core.Transaction.IProcessable).IsProcessed AndAlso
              Not target.TransactionParent.AllowWriteAfterProcess Then Return True
            'skip stocktake item
            If target.TransactionType = TransactionType.Stocktake AndAlso Not target.IncludedInStocktake Then Return True
            'skip stocktransfer item
            If target.TransactionType = TransactionType.StockTransfer AndAlso Not target.IncludedInStockTransfer Then Return True

            If DirectCast(target, IProductDetail).ProductDetails.IsSerialTracked _
                AndAlso Not LicenseRights.ModuleRights.HasSerialTracked Then
                e.Description = "A serial tracked product cannot be used as you do not have license rights to do so"
                Return False
            End If
            If DirectCast(target, IProductDetail).ProductDetails.IsLotTracked _
                AndAlso Not LicenseRights.ModuleRights.HasLotTracked Then
                e.Description = "A lot tracked product cannot be used as you do not have license rights to do so"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Always passes; its only effect is the call that lets the line update its own tracking
        ''' details.
        ''' </summary>
        Friend Shared Function UpdateTrackingDetails(target As ITrackingTransactionLine, ByVal e As RuleArgs) As Boolean
            'if component has already been deleted do not revalidate
            If target.TransactionParent IsNot Nothing AndAlso
               DirectCast(target.TransactionParent, Core.Transaction.IProcessable).IsProcessed AndAlso
              Not target.TransactionParent.AllowWriteAfterProcess Then Return True
            'skip stocktake item
            If target.TransactionType = TransactionType.Stocktake AndAlso Not target.IncludedInStocktake Then Return True

            ' A line being loaded that already has tracking keeps it, so fetching does not rebuild
            ' stored details. This check comes before the stock transfer check, but both only
            ' pass, so their order does not change the result.
            If target.RuleState = ValidationRuleState.OnFetch AndAlso target.Tracking IsNot Nothing Then Return True

            'skip stocktransfer item
            If target.TransactionType = TransactionType.StockTransfer AndAlso Not target.IncludedInStockTransfer Then Return True

            target.UpdateTrackingDetails(target)

            Return True
        End Function

        ''' <summary>
        ''' Checks only when the product needs tracking for target.StockIn and tracking exists;
        ''' otherwise the rule passes. The branch is chosen by the serial and lot flags, and a
        ''' product with neither passes.
        ''' </summary>
        Friend Shared Function ValidQuantity(target As ITrackingTransactionLine, ByVal e As RuleArgs) As Boolean
            'if component has already been deleted do not revalidate
            If target.TransactionParent IsNot Nothing AndAlso
               DirectCast(target.TransactionParent, Core.Transaction.IProcessable).IsProcessed AndAlso
              Not target.TransactionParent.AllowWriteAfterProcess Then Return True
            'skip stocktake item
            If target.TransactionType = TransactionType.Stocktake AndAlso Not target.IncludedInStocktake Then Return True
            'skip stocktransfer item
            If target.TransactionType = TransactionType.StockTransfer AndAlso Not target.IncludedInStockTransfer Then Return True

            If DirectCast(target, IProductDetail).ProductDetails.IsTrackingRequired(target.StockIn) AndAlso target.Tracking IsNot Nothing Then
                If DirectCast(target, IProductDetail).ProductDetails.IsSerialTracked _
                    AndAlso Not DirectCast(target, IProductDetail).ProductDetails.IsLotTracked Then
                    ' Example: quantity 3.5 truncates to 3, which differs, so the rule fails.
                    ' Quantity 3 with two valid serial numbers fails the count check below.
                    If Not Decimal.Truncate(target.Quantity).Equals(target.Quantity) Then
                        e.Description = "Serial tracked items must have a whole number as the quantity"
                        Return False
                    End If
                    ' ValidCount is compared with the truncated quantity as an Int32, and a
                    ' missing SerialNumbers collection counts as a mismatch.
                    If target.Tracking.SerialNumbers IsNot Nothing AndAlso
                       target.Tracking.SerialNumbers.ValidCount.Equals(Convert.ToInt32(Decimal.Truncate(target.Quantity))) Then
                        'distribution correct
                    Else
                        e.Description = "Incorrect serial number quantity assigned"
                        Return False
                    End If
                ElseIf DirectCast(target, IProductDetail).ProductDetails.IsLotTracked _
                    AndAlso Not DirectCast(target, IProductDetail).ProductDetails.IsSerialTracked Then
                    ' Lot quantities are compared with the full quantity without truncation, so
                    ' fractional lot quantities are accepted here.
                    If target.Tracking.LotNumbers IsNot Nothing AndAlso
                       target.Tracking.LotNumbers.ValidCount.Equals(target.Quantity) Then
                        'distribution correct
                    Else
                        e.Description = "Incorrect lot number quantity assigned"
                        Return False
                    End If
                ElseIf DirectCast(target, IProductDetail).ProductDetails.IsSerialTracked _
                    AndAlso DirectCast(target, IProductDetail).ProductDetails.IsLotTracked Then
                    ' For products tracked both ways only the lot count is compared with the whole
                    ' quantity; serial numbers are not counted in this branch.
                    If Not Decimal.Truncate(target.Quantity).Equals(target.Quantity) Then
                        e.Description = "Lot and Serial tracked items must have a whole number as the quantity"
                        Return False
                    End If
                    If target.Tracking.LotNumbers IsNot Nothing AndAlso
                       target.Tracking.LotNumbers.ValidCount.Equals(Convert.ToInt32(Decimal.Truncate(target.Quantity))) Then
                        'distribution correct
                    Else
                        e.Description = "Incorrect serial and lot number quantity assigned"
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Always passes; its only effect is UpdateRemaining on the tracking, which runs only when
        ''' the product says tracking needs updating and tracking exists.
        ''' </summary>
        Friend Shared Function UpdateQuantity(target As ITrackingTransactionLine, ByVal e As RuleArgs) As Boolean
            'if component has already been deleted do not revalidate
            If target.TransactionParent IsNot Nothing AndAlso
               DirectCast(target.TransactionParent, Core.Transaction.IProcessable).IsProcessed AndAlso
                 Not target.TransactionParent.AllowWriteAfterProcess Then Return True
            'skip stocktake item
            If target.TransactionType = TransactionType.Stocktake AndAlso Not target.IncludedInStocktake Then Return True
            'skip stocktransfer item
            If target.TransactionType = TransactionType.StockTransfer AndAlso Not target.IncludedInStockTransfer Then Return True

            If DirectCast(target, IProductDetail).ProductDetails.DoesTrackingNeedUpdating _
                AndAlso target.Tracking IsNot Nothing Then
                target.Tracking.UpdateRemaining()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Lifts the first broken duplicate rule found on any serial number up to the line. It
        ''' copies both description and severity, so a warning on the serial number stays a warning
        ''' on the line. Lot numbers are not examined.
        ''' </summary>
        Friend Shared Function CheckForDuplicates(target As ITrackingTransactionLine, ByVal e As RuleArgs) As Boolean
            'if component has already been deleted do not revalidate
            If target.TransactionParent IsNot Nothing AndAlso
               DirectCast(target.TransactionParent, Core.Transaction.IProcessable).IsProcessed AndAlso
              Not target.TransactionParent.AllowWriteAfterProcess Then Return True
            'skip stocktake item
            If target.TransactionType = TransactionType.Stocktake AndAlso Not target.IncludedInStocktake Then Return True
            'skip stocktransfer item
            If target.TransactionType = TransactionType.StockTransfer AndAlso Not target.IncludedInStockTransfer Then Return True

            If DirectCast(target, IProductDetail).ProductDetails.IsTrackingRequired(target.StockIn) AndAlso target.Tracking IsNot Nothing Then
                ' Matches on the property name SerialNumber and any rule name containing
                ' AllowsDuplicates. BrokenRulesCollection is cast so its entries can be read as
                ' BrokenRule objects.
                Dim rule = target.Tracking.SerialNumbers.
                    SelectMany(Of BrokenRule)(Function(s) DirectCast(s.BrokenRulesCollection, IEnumerable(Of BrokenRule))).
                    FirstOrDefault(Function(r) r.Property.Equals("SerialNumber") AndAlso
                                               r.RuleName.Contains("AllowsDuplicates"))
                If rule IsNot Nothing Then
                    e.Description = rule.Description
                    e.Severity = rule.Severity
                    Return False
                End If
            End If
            Return True
        End Function

        Friend Shared Function ValidTrackingDetails(target As ITrackingTransactionLine, ByVal e As RuleArgs) As Boolean
            'if component has already been deleted do not revalidate
            If target.TransactionParent IsNot Nothing AndAlso
               DirectCast(target.TransactionParent, Core.Transaction.IProcessable).IsProcessed AndAlso
              Not target.TransactionParent.AllowWriteAfterProcess Then Return True
            'skip stocktake item
            If target.TransactionType = TransactionType.Stocktake AndAlso Not target.IncludedInStocktake Then Return True
            'skip stocktransfer item
            If target.TransactionType = TransactionType.StockTransfer AndAlso Not target.IncludedInStockTransfer Then Return True

            If DirectCast(target, IProductDetail).ProductDetails.IsTrackingRequired(target.StockIn) AndAlso target.Tracking IsNot Nothing Then
                ' Only errors count, so warnings and information on
                ' tracking numbers do not fail the line. Or evaluates both sides, so LotNumbers
                ' and SerialNumbers must both be set.
                If target.Tracking.LotNumbers.SelectMany(Of BrokenRule)(Function(l) DirectCast(l.BrokenRulesCollection, IEnumerable(Of BrokenRule))).Any(Function(r) r.Severity = RuleSeverity.Error) Or
              target.Tracking.SerialNumbers.SelectMany(Of BrokenRule)(Function(s) DirectCast(s.BrokenRulesCollection, IEnumerable(Of BrokenRule))).Any(Function(r) r.Severity = RuleSeverity.Error) Then
                    ' One generic message covers every failing entry, whichever collection it came
                    ' from.
                    e.Description = "Tracking details are not valid"
                    Return False
                End If
            End If

            Return True
        End Function

    End Class

End Namespace
