' Reads the quote history of one service item into a read-only list of line items. GetList passes
' the item id and a start and end date through the CSLA data portal as a
' ServiceItemTransactionViewCriteria. DataPortal_Fetch then runs the
' [sv].[getServiceItemQuoteHistory] stored procedure on the platform connection and adds one
' ServiceItemQuoteLineInfo per returned row. Each item's Child_Fetch copies that row's header
' columns (transaction, customer and audit fields) and its line columns (amounts, codes and
' status) into properties inherited from ServiceItemTransactionLineInfo.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Banking
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Service.Enquiry

    ''' <summary>
    ''' Summary list of quote transaction lines
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class ServiceItemQuoteLineInfo
        Inherits ServiceItemTransactionLineInfo(Of ServiceItemQuoteLineInfo)

#Region " Data Access "

        ''' <summary>
        ''' Load a ServiceItemQuoteLineInfo object from the data reader.
        ''' </summary>
        ''' <param name="edr">The data reader.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)


            ' The party kind is not read from the row: every quote line is treated as belonging to
            ' a customer, matching the CustomerId, CustomerCode and CustomerName columns loaded
            ' below.
            Me.LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Customer)
            ' Unlike requisition lines, which fix their transaction type, quote rows carry the
            ' type in a TransactionType column that GetEnum converts to the TransactionType
            ' enumeration.
            Me.LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            ' TransactionDate, DeliveryDate and the amount columns use the nullable readers, so a
            ' database NULL stays an empty value; CreatedOn and LastModifiedOn are read with the
            ' non-nullable GetDateTime.
            Me.LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            Me.LoadProperty(_PartyProperty, edr.GetInteger("CustomerId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("CustomerCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("CustomerName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            ' Lines
            Me.LoadProperty(_IdProperty, edr.GetInteger("SalesQuoteLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))

            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))

            Me.LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            Me.LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' Quote rows store prices as charges, so UnitCharge, UnitChargeIncl and Charge are
            ' mapped onto the shared cost-named properties that requisition lines fill from cost
            ' columns.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitCharge"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitChargeIncl"))
            Me.LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Charge"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, edr.GetNullableDecimal("Tax"))
            Me.LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))

            Me.LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            Me.LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            Me.LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            Me.LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            Me.LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            Me.LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            Me.LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            Me.LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            Me.LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            ' Sales representative columns are loaded here for quotes; the requisition lines leave
            ' these properties unset.
            Me.LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            Me.LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            Me.LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))
            Me.LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            ' Quote status is kept as the raw string from the QuoteStatus column rather than
            ' converted to an enumeration.
            Me.LoadProperty(_QuoteStatusProperty, edr.GetString("QuoteStatus"))

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Readonly list of quote transaction lines.
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class ServiceItemQuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemQuoteLineInfoList, ServiceItemQuoteLineInfo)

#Region " Business Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Private, so callers must go through GetList; the data portal can still construct the
        ''' list by reflection.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend factory that packs the service item id and date range into the criteria object
        ''' whose type selects the DataPortal_Fetch below; the date filtering itself is done by the
        ''' stored procedure.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceItemId As Integer, ByVal startDate As Date, ByVal endDate As Date) As ServiceItemQuoteLineInfoList

            Return DataPortal.Fetch(Of ServiceItemQuoteLineInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))

        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As ServiceItemTransactionViewCriteria)

            ' The list is normally read-only, so Add would be refused until this flag is cleared;
            ' change events are muted so bound views see one refresh at the end instead of one per
            ' row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            ' The nested Using blocks dispose the reader, the command and then the connection
            ' manager in reverse order of creation, even when a read throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItemQuoteHistory]"

                    With criteria
                        cmd.Parameters.AddWithValue("@ServiceItemId", .ServiceItemId)
                        cmd.Parameters.AddWithValue("@StartDate", .StartDate)
                        cmd.Parameters.AddWithValue("@EndDate", .EndDate)
                    End With

                    ' Each Read advances one row, and GetObject is handed the same reader, so the
                    ' new item's Child_Fetch reads the current row's columns; an empty result
                    ' leaves the list empty.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceItemQuoteLineInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Restores the read-only state and change notifications once every row has been added
            ' and the connection is released.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
