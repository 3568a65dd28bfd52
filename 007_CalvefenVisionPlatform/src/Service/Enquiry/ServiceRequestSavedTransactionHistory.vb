' Read-only CSLA views of the lines behind a service request, loaded through stored procedures.
' Each list class runs one procedure with a service request id and a start and end date, then
' turns every returned row into a line object. Each line object loads itself from the current
' reader row through DataPortal.FetchChild. Quote lines take the customer as their party and
' requisition lines take the supplier. ServiceRequestSavedTransactionHistory loads its line list
' only when first read and drops it again when its view data is invalidated.
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry


Namespace Service.Enquiry

    ''' <summary>
    ''' One sales quote line as seen from a service request. It maps quote columns such as Charge
    ''' and UnitCharge onto the shared line properties of the base class, and also holds the quote
    ''' status text.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestQuoteLineInfo
        Inherits ServiceRequestTransactionLineInfo(Of ServiceRequestQuoteLineInfo)


        ''' <summary>
        ''' Factory used by ServiceRequestQuoteLineInfoList for each reader row. FetchChild passes
        ''' the reader and the type on to Child_Fetch, which reads the columns of the row the reader
        ''' is currently on.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, LineTransactionType As Enumerations.TransactionType) As ServiceRequestQuoteLineInfo
            ' Only SalesQuote is accepted, so a quote line object cannot be built from a row
            ' fetched for another kind of transaction; any other value throws before anything is
            ' read.
            If LineTransactionType = Enumerations.TransactionType.SalesQuote Then
                Return DataPortal.FetchChild(Of ServiceRequestQuoteLineInfo)(edr, LineTransactionType)
            Else
                Throw New InvalidOperationException("Invalid Transaction Type")
            End If
        End Function

        ''' <summary>
        ''' Shadows hides the base class member of the same name, so FetchChild reaches this version
        ''' for quote lines. The reader must already be positioned on a row, because this method
        ''' never calls Read.
        ''' </summary>
        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, LineTransactionType As Enumerations.TransactionType)

            ' The argument is loaded first, and the TransactionType column read on the next line
            ' then replaces it, so the stored value is whatever the procedure returns for that
            ' row.
            MyBase.LoadProperty(Of Enumerations.TransactionType)(_TransactionTypeProperty, LineTransactionType)
            MyBase.LoadProperty(Of Enumerations.TransactionType)(_TransactionTypeProperty, edr.GetEnum(Of Enumerations.TransactionType)("TransactionType"))
            MyBase.LoadProperty(Of Integer)(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            MyBase.LoadProperty(Of String)(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            MyBase.LoadProperty(Of DateTime)(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            MyBase.LoadProperty(Of String)(_ReferenceProperty, edr.GetString("Reference"))
            ' Quote parties are always customers, so the generic party properties are filled from
            ' the CustomerId, CustomerCode and CustomerName columns.
            MyBase.LoadProperty(Of Enumerations.ObjectType)(_PartyObjectTypeProperty, Enumerations.ObjectType.Customer)
            MyBase.LoadProperty(Of Integer)(_PartyProperty, edr.GetInteger("CustomerId"))
            MyBase.LoadProperty(Of String)(_PartyCodeProperty, edr.GetString("CustomerCode"))
            MyBase.LoadProperty(Of String)(_PartyDescriptionProperty, edr.GetString("CustomerName"))
            MyBase.LoadProperty(Of String)(_CreatedByProperty, edr.GetString("CreatedBy"))
            MyBase.LoadProperty(Of DateTime)(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            MyBase.LoadProperty(Of String)(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            MyBase.LoadProperty(Of DateTime)(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            'Line Properties
            MyBase.LoadProperty(Of Integer)(_IdProperty, edr.GetInteger("SalesQuoteLineId"))
            ' The header properties above repeat on every row of the same transaction, while the
            ' properties from here on change from line to line.
            MyBase.LoadProperty(Of Integer)(_LineNumberProperty, edr.GetInteger("LineNo"))
            MyBase.LoadProperty(Of String)(_NotesProperty, edr.GetString("Notes"))
            MyBase.LoadProperty(Of String)(_DescriptionProperty, edr.GetString("Description"))
            ' DeliveryDate and Total are the only two columns read through the nullable getters,
            ' so these two properties are the ones that can hold Nothing.
            MyBase.LoadProperty(Of DateTime?)(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            MyBase.LoadProperty(Of Decimal)(_QuantityProperty, edr.GetDecimal("Quantity"))
            ' On a quote, the exclusive and inclusive unit values come from the charge columns.
            ' The requisition loader fills the same properties from its cost columns.
            MyBase.LoadProperty(Of Decimal)(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCharge"))
            MyBase.LoadProperty(Of Decimal)(_UnitCostInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            ' ExtendedPrice takes the line's Charge column as the procedure returns it; this
            ' method computes no figure from quantity, price or discount.
            MyBase.LoadProperty(Of Decimal)(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            MyBase.LoadProperty(Of Decimal)(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            MyBase.LoadProperty(Of Decimal)(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            MyBase.LoadProperty(Of Decimal)(_TaxProperty, edr.GetDecimal("Tax"))
            MyBase.LoadProperty(Of Decimal?)(_TotalProperty, edr.GetNullableDecimal("Total"))

            MyBase.LoadProperty(Of Integer)(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            MyBase.LoadProperty(Of String)(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            MyBase.LoadProperty(Of String)(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            MyBase.LoadProperty(Of Integer)(_ProjectProperty, edr.GetInteger("ProjectId"))
            MyBase.LoadProperty(Of String)(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            MyBase.LoadProperty(Of String)(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            MyBase.LoadProperty(Of Integer)(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            MyBase.LoadProperty(Of String)(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            MyBase.LoadProperty(Of String)(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            MyBase.LoadProperty(Of Integer)(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            MyBase.LoadProperty(Of String)(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            MyBase.LoadProperty(Of String)(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))

            MyBase.LoadProperty(Of Integer)(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            MyBase.LoadProperty(Of String)(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            MyBase.LoadProperty(Of String)(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))
            MyBase.LoadProperty(Of Boolean)(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' The quote status is kept as plain text from the row, whereas requisition lines keep
            ' their status as an enumeration.
            MyBase.LoadProperty(Of String)(_QuoteStatusProperty, edr.GetString("QuoteStatus"))

        End Sub

    End Class

    ''' <summary>
    ''' Read-only collection of quote lines for one service request within a date range. It can only
    ''' be built through GetList, because the constructor is private.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestQuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestQuoteLineInfoList, ServiceRequestQuoteLineInfo)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The three arguments are wrapped in a criteria object. DataPortal.Fetch then creates the
        ''' list and routes that criteria to DataPortal_Fetch.
        ''' </summary>
        Friend Shared Function GetList(serviceRequestId As Integer, startDate As DateTime, endDate As DateTime) As ServiceRequestQuoteLineInfoList
            Return DataPortal.Fetch(Of ServiceRequestQuoteLineInfoList)(New ServiceRequestTransactionViewCriteria(serviceRequestId, startDate, endDate))
        End Function

        ''' <summary>
        ''' The rows are added in the order the stored procedure returns them. For example, three
        ''' returned rows give a list of three lines in that same order.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)
            ' The list has to be writable while it is filled, because Add is refused on a
            ' read-only list.
            IsReadOnly = False
            ' Change events are switched off so that filling the list does not raise a
            ' notification for every single Add.
            RaiseListChangedEvents = False
            ' The nested Using blocks dispose of the reader, then the command, then the connection
            ' manager, in that order, when the fetch leaves them.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestQuoteLines]"

                    ' The criteria values are passed to the procedure unchanged; any filtering by
                    ' date range happens inside the procedure.
                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)


                    ' ExtendedSafeDataReader wraps the raw reader and supplies the typed getters
                    ' that the line Child_Fetch methods call by column name.
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read()
                            Me.Add(ServiceRequestQuoteLineInfo.GetObject(edr, Enumerations.TransactionType.SalesQuote))
                        Loop
                    End Using
                End Using
            End Using
            ' Read-only mode and change events are switched back on only after the last row has
            ' been added, so callers see a finished list that they cannot change.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
    End Class

    ''' <summary>
    ''' One purchase requisition line as seen from a service request. Its party is the supplier, and
    ''' it adds the purchase order number, the order reference and the requisition status to the
    ''' shared line properties.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestRequisitionLineInfo
        Inherits ServiceRequestTransactionLineInfo(Of ServiceRequestRequisitionLineInfo)

        ''' <summary>
        ''' Accepts only PurchaseRequisition and throws InvalidOperationException for any other
        ''' type, mirroring the quote line factory.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, LineTransactionType As Enumerations.TransactionType) As ServiceRequestRequisitionLineInfo
            If LineTransactionType = Enumerations.TransactionType.PurchaseRequisition Then
                Return DataPortal.FetchChild(Of ServiceRequestRequisitionLineInfo)(edr, LineTransactionType)
            Else
                Throw New InvalidOperationException("Invalid Transaction Type")
            End If
        End Function

        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, LineTransactionType As Enumerations.TransactionType)
            ' The argument is loaded and then replaced on the next line by the fixed
            ' PurchaseRequisition value, so this method reads no transaction type column from the
            ' row.
            MyBase.LoadProperty(Of Enumerations.TransactionType)(_TransactionTypeProperty, LineTransactionType)
            MyBase.LoadProperty(Of Enumerations.TransactionType)(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseRequisition)
            ' The transaction id and number come from requisition-specific columns, unlike quote
            ' lines, which read the generic TransactionId and TransactionNumber columns.
            MyBase.LoadProperty(Of Integer)(_TransactionIdProperty, edr.GetInteger("PurchaseRequisitionId"))
            MyBase.LoadProperty(Of String)(_TransactionNumberProperty, edr.GetString("PurchaseRequisitionNumber"))
            MyBase.LoadProperty(Of DateTime)(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            MyBase.LoadProperty(Of String)(_ReferenceProperty, edr.GetString("Reference"))
            ' Requisition parties are always suppliers, so the party properties are filled from
            ' the SupplierId, SupplierCode and SupplierName columns.
            MyBase.LoadProperty(Of Enumerations.ObjectType)(_PartyObjectTypeProperty, Enumerations.ObjectType.Supplier)
            MyBase.LoadProperty(Of Integer)(_PartyProperty, edr.GetInteger("SupplierId"))
            MyBase.LoadProperty(Of String)(_PartyCodeProperty, edr.GetString("SupplierCode"))
            MyBase.LoadProperty(Of String)(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            MyBase.LoadProperty(Of String)(_CreatedByProperty, edr.GetString("CreatedBy"))
            MyBase.LoadProperty(Of DateTime)(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            MyBase.LoadProperty(Of String)(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            MyBase.LoadProperty(Of DateTime)(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            'Line Properties
            MyBase.LoadProperty(Of Integer)(_IdProperty, edr.GetInteger("PurchaseRequisitionLineId"))
            MyBase.LoadProperty(Of Integer)(_LineNumberProperty, edr.GetInteger("LineNo"))
            MyBase.LoadProperty(Of String)(_NotesProperty, edr.GetString("Notes"))
            MyBase.LoadProperty(Of String)(_DescriptionProperty, edr.GetString("Description"))
            MyBase.LoadProperty(Of DateTime?)(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            MyBase.LoadProperty(Of Decimal)(_QuantityProperty, edr.GetDecimal("Quantity"))
            ' Here the exclusive and inclusive unit values and the extended price come from the
            ' UnitCost, UnitCostIncl and Cost columns. No sales representative is loaded for
            ' requisition lines.
            MyBase.LoadProperty(Of Decimal)(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            MyBase.LoadProperty(Of Decimal)(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            MyBase.LoadProperty(Of Decimal)(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
            MyBase.LoadProperty(Of Decimal)(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            MyBase.LoadProperty(Of Decimal)(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            MyBase.LoadProperty(Of Decimal)(_TaxProperty, edr.GetDecimal("Tax"))
            MyBase.LoadProperty(Of Decimal?)(_TotalProperty, edr.GetNullableDecimal("Total"))

            MyBase.LoadProperty(Of Integer)(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            MyBase.LoadProperty(Of String)(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            MyBase.LoadProperty(Of String)(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            MyBase.LoadProperty(Of Integer)(_ProjectProperty, edr.GetInteger("ProjectId"))
            MyBase.LoadProperty(Of String)(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            MyBase.LoadProperty(Of String)(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            MyBase.LoadProperty(Of Integer)(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            MyBase.LoadProperty(Of String)(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            MyBase.LoadProperty(Of String)(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            MyBase.LoadProperty(Of Integer)(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            MyBase.LoadProperty(Of String)(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            MyBase.LoadProperty(Of String)(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))
            MyBase.LoadProperty(Of Boolean)(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' The source order properties are filled from the purchase order columns returned on
            ' the same row as the requisition line.
            MyBase.LoadProperty(Of String)(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            MyBase.LoadProperty(Of String)(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))
            ' The StatusId column is converted to the PurchaseRequisitionStatus enumeration when
            ' it is read.
            MyBase.LoadProperty(Of Enumerations.PurchaseRequisitionStatus)(_RequisitionStatusProperty, edr.GetEnum(Of Enumerations.PurchaseRequisitionStatus)("StatusId"))
        End Sub

    End Class

    ''' <summary>
    ''' Read-only collection of requisition lines for one service request within a date range. It is
    ''' built the same way as the quote line list but calls a different stored procedure.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestRequisitionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceRequestRequisitionLineInfoList, ServiceRequestRequisitionLineInfo)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The list is created only through DataPortal.Fetch with a date-bounded criteria object,
        ''' because its constructor is private.
        ''' </summary>
        Friend Shared Function GetList(serviceRequestId As Integer, startDate As DateTime, endDate As DateTime) As ServiceRequestRequisitionLineInfoList
            Return DataPortal.Fetch(Of ServiceRequestRequisitionLineInfoList)(New ServiceRequestTransactionViewCriteria(serviceRequestId, startDate, endDate))
        End Function

        ''' <summary>
        ''' The list is filled while writable and with change events off, then switched back to
        ''' read-only with events restored, just as the quote line list does.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestRequisitionLines]"

                    cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Every row returned becomes one requisition line through GetObject, which
                    ' refuses any transaction type other than PurchaseRequisition.
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read()
                            Me.Add(ServiceRequestRequisitionLineInfo.GetObject(edr, Enumerations.TransactionType.PurchaseRequisition))
                        Loop
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
    End Class


    ''' <summary>
    ''' Transaction history for a service request whose line list is fetched on demand. The list is
    ''' fetched using the Id, StartDate and EndDate of this object, and is cleared through
    ''' IInvalidateViewData so that a later read fetches it again.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestSavedTransactionHistory
        Inherits ServiceRequestTransactionHistory(Of ServiceRequestSavedTransactionHistory)
        Implements IInvalidateViewData

#Region "BusinessProperties"

        ''' <summary>
        ''' No value is loaded into this property when the object is created; it stays Nothing until
        ''' the LineList getter first fills it.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestSavedTransactionLineInfoList) = RegisterProperty(Of ServiceRequestSavedTransactionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As ServiceRequestSavedTransactionLineInfoList
            Get
                ' Checking with ReadProperty avoids the authorization checks that GetProperty
                ' applies, and the fetch runs only while the stored value is Nothing. A second
                ' read returns the same list without querying again.
                If (ReadProperty(_LineListProperty) Is Nothing) Then
                    LoadProperty(_LineListProperty, ServiceRequestSavedTransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                ' GetProperty returns the list that is now stored, whether it was fetched just now
                ' or on an earlier read.
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Clearing the cached list means the next read of LineList runs the fetch again with the
        ''' current Id and date range.
        ''' </summary>
        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' The DirectCast gives Nothing the list type, so that the typed overload of
            ' LoadProperty is chosen.
            LoadProperty(_LineListProperty, DirectCast(Nothing, ServiceRequestSavedTransactionLineInfoList))
        End Sub
    End Class


End Namespace
