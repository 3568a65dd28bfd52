' Holds one supplier transaction that a supplier journal line offsets against, built on
' TransactionOffset. Rows are read through GetObject into Child_Fetch, which first looks up the
' supplier's currency and then maps the reader columns onto the inherited properties. Inserts and
' updates both go through one merge stored procedure. That procedure writes the offset amount and,
' for new rows, hands the generated id back. The party type is fixed to Supplier.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors.Transaction

Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class SupplierOffsetLine

        Inherits TransactionOffset(Of SupplierOffsetLine)

#Region " Properties and Methods "

#Region "Constants"

#End Region

#Region "Member Declarations"

        Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Read-only; set only during fetch from the supplier's group currency.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails As CurrencyDetailInfo
            Get
                Return GetProperty(_CurrencyDetailsProperty)
            End Get
        End Property

        Protected Overrides ReadOnly Property PartyType As PartyType
            Get
                Return PartyType.Supplier
            End Get
        End Property

#End Region

#Region " Methods "

#End Region

#End Region

#Region " Constructors and Factory methods"

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, SupplierId As Integer) As SupplierOffsetLine
            Return DataPortal.FetchChild(Of SupplierOffsetLine)(edr, SupplierId)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, SupplierId As Integer)

            ' The currency comes from the supplier's group, not from the row, with one supplier
            ' lookup per row read, so all offsets fetched for one supplier share a currency.
            LoadProperty(_CurrencyDetailsProperty, SupplierDetailInfo.GetObject(SupplierId).Group.Currency)


            OnFetch(edr)

        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As SupplierJournalLine)

            OnInsertUpdate(parent)

        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SupplierJournalLine)

            OnInsertUpdate(parent)

        End Sub

        Private Overloads Sub OnFetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr

                ' SupplierJournalLineOffsetId is the offset's own key and becomes Id, while
                ' TransactionId points at the transaction being offset.
                LoadProperty(_IdProperty, .GetInteger("SupplierJournalLineOffsetId"))
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_AgingDateProperty, .GetDateTime("AgingDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                ' Total is the foreign credit less the foreign debit: a row with ForeignCredit 500
                ' and ForeignDebit 120 gets a Total of 380, and a debit-heavy row yields a
                ' negative Total.
                LoadProperty(_TotalProperty, .GetDecimal("ForeignCredit") - .GetDecimal("ForeignDebit"))
                LoadProperty(_OutstandingProperty, .GetDecimal("ForeignOutstanding"))
                ' Settlement discount and discount amount start at zero on every fetch instead of
                ' being read from the row.
                LoadProperty(_SettlementDiscountProperty, 0D)
                LoadProperty(_AmountProperty, .GetDecimal("Amount"))

                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(_UnRealisedGainProperty, .GetDecimal("UnRealisedGain"))
                LoadProperty(_UnRealisedLossProperty, .GetDecimal("UnRealisedLoss"))

                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                ' AmountDue is seeded from Outstanding, so ForeignOutstanding has to be loaded
                ' before this line.
                LoadProperty(_AmountDueProperty, Outstanding)
                LoadProperty(_DiscountAmountProperty, 0D)

                ' Rule checks on discount and amount run only for rows not yet posted; posted rows
                ' skip them.
                If Not edr.GetBoolean("IsPosted") Then
                    ValidationRules.CheckRules(_DiscountAmountProperty)
                    ValidationRules.CheckRules(_AmountProperty)
                End If

                ' For offsets not marked to Process, Discount takes the SettlementDiscount value.
                If Not Process Then
                    Discount = SettlementDiscount
                End If

            End With

        End Sub

        Private Overloads Sub OnInsertUpdate(ByVal parent As SupplierJournalLine)

            Using DBConnection As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = DBConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergeSupplierJournalLineOffset]"

                    With cmd.Parameters
                        ' Id goes in as InputOutput so the merge procedure can hand back the key
                        ' it assigns to a new row.
                        Dim savedIdParam As SqlClient.SqlParameter = .AddWithValue("@SupplierJournalLineOffsetId", Id)
                        savedIdParam.Direction = ParameterDirection.InputOutput

                        ' The parent journal line's Id links the offset to that line, so the
                        ' parent has to carry its saved id by the time its offsets are written.
                        .AddWithValue("@SupplierJournalLineId", parent.Id)
                        .AddWithValue("@Amount", Amount)
                        .AddWithValue("@TransactionId", TransactionId)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")


                        cmd.ExecuteNonQuery()

                        'If the id is temp then update the Id property with the new recourd
                        If Me.IsNew Then
                            ' Only a new offset takes the returned key; an existing one keeps its
                            ' Id. CSLA marks the object old only after the child handler returns,
                            ' so IsNew still shows the pre-save state here.
                            LoadProperty(_IdProperty, Convert.ToInt32(savedIdParam.Value))
                        End If

                    End With

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
