' Gives the quote history of a service model. It holds a history object with a lazily fetched line
' list, a line item that maps one quote-line row, and the list that runs the fetch. LineList
' checks its backing property and, when empty, calls ServiceModelQuoteLineInfoList.GetList with
' the history's Id, StartDate and EndDate. GetList goes through the data portal to
' DataPortal_Fetch, which runs the quote history procedure and builds one
' ServiceModelQuoteLineInfo per row via its Child_Fetch. InvalidateData clears the cached list so
' the next LineList read queries again.
Imports Csla
Imports Csla.Data


Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry


#Region "Service Model Quote History object"

    <Serializable()> _
    Public NotInheritable Class ServiceModelQuoteHistory
        Inherits ServiceModelTransactionHistory(Of ServiceModelQuoteHistory)
        Implements Global.Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Fields "

        ''' <summary>
        ''' Managed property caching the line list; it is Nothing until LineList is first read, and
        ''' again after InvalidateData.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelQuoteLineInfoList) = RegisterProperty(Of ServiceModelQuoteLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Properties "

        Public ReadOnly Property LineList As ServiceModelQuoteLineInfoList
            Get
                ' ReadProperty skips authorization so the emptiness test does not depend on the
                ' caller's rights; GetProperty applies them on return. Reading LineList twice
                ' without InvalidateData in between runs the procedure once.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelQuoteLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Clearing instead of reloading postpones the database call until LineList is next read.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class ServiceModelQuoteLineInfo
        Inherits ServiceModelTransactionLineInfo(Of ServiceModelQuoteLineInfo)


#Region " Properties "

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Maps only the reader's current row; the list's loop does the advancing.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceModelQuoteLineInfo
            Return DataPortal.FetchChild(Of ServiceModelQuoteLineInfo)(edr)
        End Function

        Public Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The party type is set to Customer for every quote line, and the party id, code and
            ' name below come from the customer columns.
            LoadProperty(_PartyObjectTypeProperty, ObjectType.Customer)
            ' Transaction type and id are read from the row here, not set as constants.
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_PartyProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("CustomerCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("CustomerName"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            ' The item's Id is the quote-line key, while TransactionId identifies the transaction
            ' the line belongs to.
            LoadProperty(_IdProperty, edr.GetInteger("SalesQuoteLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' Charge columns fill the base class's cost-named properties: UnitCharge goes to
            ' exclusive unit cost, UnitChargeIncl to inclusive, and Charge to extended price.
            LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitCharge"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitChargeIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Charge"))
            LoadProperty(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))

            ' Each lookup is loaded as an id plus its code and description from the same row, so
            ' no further query is needed to display it.
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))

            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' Quote status is kept as the text the procedure returns rather than parsed into an
            ' enum.
            LoadProperty(_QuoteStatusProperty, edr.GetString("QuoteStatus"))

        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class ServiceModelQuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelQuoteLineInfoList, ServiceModelQuoteLineInfo)

#Region " Business Methods "

#End Region

#Region " Shared Factory Methods "

        ''' <summary>
        ''' Private so lists are created only through GetList.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend limits the fetch to callers in this assembly, such as the history's LineList
        ''' getter.
        ''' </summary>
        Friend Shared Function GetList(ServiceModelId As Integer, startDate As DateTime, endDate As DateTime) As ServiceModelQuoteLineInfoList
            Return DataPortal.Fetch(Of ServiceModelQuoteLineInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ServiceModelTransactionViewCriteria)
            ' Adding is allowed and ListChanged muted only for the load; both are restored after
            ' the reader is exhausted.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using connection As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = connection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelQuoteHistory]"
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' One item per row in procedure order; a date range with no quotes gives
                        ' an empty list.
                        Do While edr.Read
                            Me.Add(ServiceModelQuoteLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

#End Region

End Namespace
