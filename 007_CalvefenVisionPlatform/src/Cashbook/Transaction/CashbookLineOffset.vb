Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient

Namespace Cashbook.Transaction


    ''' <summary>
    ''' Base for allocations of a cashbook line against an outstanding transaction. It loads one
    ''' offset row, with signs chosen by party type and derived due and discount figures, and saves
    ''' the allocated amount and discount through a merge procedure.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CashbookLineOffset
        Inherits TransactionOffset(Of CashbookLineOffset)

        Protected Sub New()
            ' require use of factory methods
        End Sub

#Region " Shared Methods "


        ''' <summary>
        ''' Supplier rows take credit minus debit as the total and keep the tax as stored. Other
        ''' party types take debit minus credit and negate the tax.
        ''' </summary>
        Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal type As PartyType)

            With edr

                LoadProperty(_IdProperty, .GetInteger("CashbookLineOffsetId"))
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AgingDateProperty, .GetDateTime("AgingDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))

                If type = PartyType.Supplier Then
                    LoadProperty(_TotalProperty, .GetDecimal("ForeignCredit") - .GetDecimal("ForeignDebit"))
                    LoadProperty(_TaxProperty, .GetDecimal("TaxAmount"))
                    LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                    LoadProperty(_SettlementDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                    LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                    LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                    LoadProperty(_UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                    LoadProperty(_UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))
                Else
                    LoadProperty(_TotalProperty, .GetDecimal("ForeignDebit") - .GetDecimal("ForeignCredit"))
                    LoadProperty(_TaxProperty, -.GetDecimal("TaxAmount"))
                    LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                    LoadProperty(_SettlementDiscountProperty, .GetDecimal("PromptPaymentDiscount"))
                    LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                    LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                    LoadProperty(_UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                    LoadProperty(_UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))
                End If

                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_AmountProperty, .GetDecimal("Amount"))
                ' AmountDue removes the settlement discount percentage from the outstanding
                ' amount, rounded to two places away from zero. For example, Outstanding 200 with
                ' SettlementDiscount 2.5 gives 200 - 5.00 = 195.00. Outstanding and
                ' SettlementDiscount must already be loaded.
                LoadProperty(_AmountDueProperty, Me.Outstanding - Math.Round(Me.Outstanding * (Me.SettlementDiscount / 100), 2, MidpointRounding.AwayFromZero))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))
                ' Discount is DiscountAmount as a percentage of Amount + DiscountAmount. For
                ' example, Amount 95 and DiscountAmount 5 give 5 / 100 * 100 = 5.00. A zero total
                ' is replaced by 1 so the division cannot fail.
                LoadProperty(_DiscountProperty, Math.Round((Me.DiscountAmount / If(Me.Amount + Me.DiscountAmount = 0, 1, Me.Amount + Me.DiscountAmount)) * 100, 2, MidpointRounding.AwayFromZero))
                ' An offset counts as processed when it already carries an allocated amount or
                ' discount.
                LoadProperty(_ProcessProperty, Me.Amount <> 0 OrElse Me.DiscountAmount <> 0)
                CheckRules(ValidationRuleState.OnFetch, _AmountProperty)

                ' An unprocessed offset starts with the settlement discount as its discount
                ' percentage. This is assigned through the property rather than LoadProperty,
                ' after CheckRules has run.
                If Not Me.Process Then
                    Me.Discount = Me.SettlementDiscount
                End If

            End With

        End Sub

        ''' <summary>
        ''' Writes the offset only when it holds an amount or discount, or when Amount, Process or
        ''' DiscountAmount was changed. An allocation edited back to zero is therefore still sent to
        ''' the merge procedure, while untouched zero offsets are not written.
        ''' </summary>
        Protected Sub OnInsertUpdate(parent As CashbookLine)

            If Me.Amount <> 0 OrElse Me.DiscountAmount <> 0 OrElse
               FieldManager.IsFieldDirty(_AmountProperty) OrElse
               FieldManager.IsFieldDirty(_ProcessProperty) OrElse
               FieldManager.IsFieldDirty(_DiscountAmountProperty) Then

                Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using cmd = connMgr.Connection.CreateCommand

                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[cb].[mergeCashbookLineOffset]"

                        ' The id is passed both ways: the procedure receives the current id and
                        ' returns the stored one. The returned id is loaded back only for a new
                        ' offset.
                        With cmd.Parameters.AddWithValue("@CashbookLineOffsetId", Me.Id)
                            .Direction = ParameterDirection.InputOutput
                        End With

                        cmd.Parameters.AddWithValue("@CashbookLineId", parent.Id)
                        cmd.Parameters.AddWithValue("@Amount", Me.Amount)
                        cmd.Parameters.AddWithValue("@DiscountAmount", Me.DiscountAmount)
                        cmd.Parameters.AddWithValue("@TransactionId", Me.TransactionId)
                        cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                        cmd.ExecuteNonQuery()

                        If Me.IsNew Then LoadProperty(_IdProperty, CType(cmd.Parameters("@CashbookLineOffsetId").Value, Integer))

                    End Using
                End Using
            End If

        End Sub

#End Region

    End Class

End Namespace
