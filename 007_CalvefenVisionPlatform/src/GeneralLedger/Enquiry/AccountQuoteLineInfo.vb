' Loads the sales quote lines posted against a general ledger account within a date range, as a
' read-only list of line records. GetList passes an AccountTransactionViewCriteria holding the
' account id and the start and end dates to the CSLA data portal, which routes it to
' DataPortal_Fetch. DataPortal_Fetch runs a stored procedure on the company's platform connection
' and adds one AccountQuoteLineInfo per returned row, filled from that row by Child_Fetch. The
' list is unlocked and its change events are muted only while it is filled, so any new fill step
' must sit between those two points.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

#Region " Account Quote Line Info "

    ''' <summary>
    ''' One read-only quote line, carrying the quote header fields (number, dates, party, status)
    ''' repeated on every line as well as the line's own values.
    ''' </summary>
    <Serializable()> _
    Public Class AccountQuoteLineInfo
        Inherits AccountTransactionLineInfo(Of AccountQuoteLineInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Load object from the data reader
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Every column name below must match a column in the stored procedure's result set;
            ' values come from the row the list's read loop is currently on.
            With edr
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))
                LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("PartyDescription"))
                ' Object type and party type are not read from the row, so every quote line is
                ' fixed as a customer document whatever the data says.
                LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
                LoadProperty(_PartyTypeProperty, PartyType.Customer)
                LoadProperty(_QuoteStatusProperty, .GetString("QuoteStatus"))
                ' The line's own id comes from LineId, while HeaderId further down holds the id of
                ' the quote the line belongs to.
                LoadProperty(_IdProperty, .GetInteger("LineId"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                ' The quoted Quantity column is stored in the inherited QuantityInvoiced property,
                ' since quote lines reuse the base transaction line's fields.
                LoadProperty(_QuantityInvoicedProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitPriceExclusive"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("ExtendedPrice"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitPriceInclusive"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                ' The Discount column fills the amount property, kept apart from the
                ' DiscountPercentage read just above.
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                ' DeliveryDate is read through the nullable getter, so a line without a delivery
                ' date holds Nothing rather than a default date.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
                LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With
        End Sub

#End Region

    End Class

#End Region


#Region " Account Quote Line Info (List) "

    ''' <summary>
    ''' Read-only collection of quote lines for one account and date range, built only through
    ''' GetList.
    ''' </summary>
    <Serializable()> _
    Public Class AccountQuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of AccountQuoteLineInfoList, AccountQuoteLineInfo)

#Region " Constructors "

        ''' <summary>
        ''' A private constructor leaves GetList and the data portal as the only ways to create the
        ''' list.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Retrieves the account history information.
        ''' </summary>
        ''' <param name="AccountId"></param>
        ''' <param name="StartDate"></param>
        ''' <param name="EndDate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetList(ByVal AccountId As Integer, _
                                       ByVal StartDate As DateTime, _
                                       ByVal EndDate As DateTime) As AccountQuoteLineInfoList

            ' The data portal picks DataPortal_Fetch by the criteria's type; being Friend, GetList
            ' can only be called from within this assembly.
            Return DataPortal.Fetch(Of AccountQuoteLineInfoList) _
                (New AccountTransactionViewCriteria(AccountId, StartDate, EndDate))

        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Retrieves the sales quote lines for the account within the date range
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)

            ' A CSLA read-only list refuses Add while IsReadOnly is set, so it is cleared for the
            ' fill; list-changed events are muted so bound views are not told about each row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Opens or reuses the platform connection for the current company; the Using block
            ' releases the manager when the fill ends.
            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' The three parameter names below must match the stored procedure's signature.
                    cmd.CommandText = "[gl].[getAccountSalesQuoteHistoryLines]"
                    cmd.Parameters.AddWithValue("@AccountId", criteria.accountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Rows are added in the order the procedure returns them; an empty result
                        ' leaves an empty list.
                        While edr.Read
                            Me.Add(AccountQuoteLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            ' Locks the list again and restores change notification once all rows are in.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

#End Region

End Namespace
