' Loads a service item's invoice history as a read-only list of line rows. GetList passes the
' service item id and date range to the Csla data portal, which runs DataPortal_Fetch. That method
' opens a platform connection, calls the getServiceItemInvoiceHistory stored procedure and, for
' each returned row, adds the item that ServiceItemInvoiceLineInfo.GetObject builds from the
' shared reader. Child_Fetch copies the current row's columns into the inherited registered
' properties. The list is unlocked while it is filled and locked again afterwards, so callers
' receive a finished, read-only collection.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    ''' <summary>
    ''' Represents a collapsed ServiceItemTransaction row to provide BindingList support
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceItemInvoiceLineInfo

        Inherits ServiceItemTransactionLineInfo(Of ServiceItemInvoiceLineInfo)

#Region " Business Methods "
#Region " Child Data Access "

        ''' <summary>
        ''' Load defaults for the List item.
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

            ' Transaction-level fields such as type, number, party and audit stamps come from the
            ' same row as the line fields, so each list item stands on its own. Because this
            ' method is private, Csla's data portal reaches it through reflection.
            LoadProperty(Of TransactionType)(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(Of Integer)(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(Of String)(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(Of Date?)(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(Of String)(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(Of ObjectType)(_PartyObjectTypeProperty, edr.GetEnum(Of ObjectType)("PartyType"))
            LoadProperty(Of Integer)(_PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(Of String)(_PartyCodeProperty, edr.GetString("PartyCode"))
            ' Column names and property names differ in places: PartyName feeds PartyDescription
            ' here, and UnitPrice, Price and Discount map the same way below. These string
            ' literals must match the stored procedure's result columns, not the property names.
            LoadProperty(Of String)(_PartyDescriptionProperty, edr.GetString("PartyName"))
            LoadProperty(Of String)(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(Of Date)(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(Of String)(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(Of Date)(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            ' The row's LineId, not its TransactionId, becomes the item's Id, so several items can
            ' share one transaction.
            LoadProperty(Of Integer)(_IdProperty, edr.GetInteger("LineId"))
            LoadProperty(Of Integer)(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(Of String)(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(Of String)(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(Of Date?)(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            ' Amount columns are read with the nullable getters into Decimal? properties. The
            ' Integer ids and the CreatedOn and LastModifiedOn dates above use the plain getters
            ' instead.
            LoadProperty(Of Decimal?)(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            LoadProperty(Of Decimal?)(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(Of Decimal?)(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(Of Decimal?)(_ExtendedPriceProperty, edr.GetNullableDecimal("Price"))
            LoadProperty(Of Decimal?)(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(Of Decimal?)(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(Of Decimal?)(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(Of Decimal?)(_TotalProperty, edr.GetNullableDecimal("Total"))

            LoadProperty(Of Integer)(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(Of String)(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(Of String)(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(Of Integer)(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(Of String)(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(Of String)(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(Of Integer)(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(Of String)(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(Of String)(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(Of Boolean)(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' Invoice lines take their source order link from dedicated columns.
            ' ServiceItemOrderLineInfo instead points these properties at the line's own
            ' TransactionId and LineId.
            LoadProperty(Of Integer)(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(Of Integer)(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            LoadProperty(Of String)(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            LoadProperty(Of String)(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))

            LoadProperty(Of String)(_AuditNoProperty, edr.GetString("AuditNo"))

        End Sub

#End Region
#End Region

    End Class

    ''' <summary>
    ''' This will hold a list of ServiceItemInvoiceLineInfo objects.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class ServiceItemInvoiceLineInfoList

        Inherits CalvefenReadOnlyListBase(Of ServiceItemInvoiceLineInfoList, ServiceItemInvoiceLineInfo)

#Region "Factory Methods"
#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so code outside this assembly cannot create the list. The criteria object
        ''' carries the id and date range, and Csla picks DataPortal_Fetch by that parameter type.
        ''' </summary>
        Friend Shared Function GetList(ServiceItemId As Integer, startDate As Date, endDate As Date) As ServiceItemInvoiceLineInfoList
            Return Csla.DataPortal.Fetch(Of ServiceItemInvoiceLineInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))
        End Function

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ServiceItemInvoiceLineInfoList"/> class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
        End Sub

#End Region
#End Region

#Region " Business Methods "
#Region " Data Access "

        ''' <summary>
        ''' Fetches the specified ServiceItem id.
        ''' </summary>
        ''' <param name="criteria">The criteria.</param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(criteria As ServiceItemTransactionViewCriteria)

            ' Add is refused while IsReadOnly is True, so the list is opened before filling.
            ' List-changed events are muted so bound controls do not react to every row.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            ' The nested Using blocks dispose the reader, command and connection manager in
            ' reverse order, even if the procedure or a row load throws.
            Using Context = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cm = Context.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    ' The date range is passed through unchanged, so the procedure alone decides
                    ' which transactions fall between StartDate and EndDate.
                    cm.CommandText = "[sv].[getServiceItemInvoiceHistory]"
                    cm.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using sdr As New Data.ExtendedSafeDataReader(cm.ExecuteReader)

                        While sdr.Read
                            ' GetObject receives the reader positioned on the current row, so the
                            ' item must read all of its columns before the next Read advances it.
                            Me.Add(ServiceItemInvoiceLineInfo.GetObject(sdr))
                        End While

                    End Using

                End Using

            End Using

            ' Locks the list again and resumes change notifications now that every row is in
            ' place.
            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region
#End Region

    End Class

End Namespace
