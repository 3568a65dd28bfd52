' Gives the purchase requisition history of a service model. It holds a history object with a
' lazily fetched line list, a line item that maps one requisition-line row, and the list that runs
' the fetch. LineList calls ServiceModelRequisitionLineInfoList.GetList with the history's Id,
' StartDate and EndDate only while its cached value is Nothing. GetList passes a criteria object
' through the data portal to DataPortal_Fetch, which runs the requisition history procedure and
' makes one ServiceModelRequisitionLineInfo per row. InvalidateData drops the cached list so the
' next read fetches it again.
Imports Csla
Imports Csla.Data


Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelRequisitionHistory
        Inherits ServiceModelTransactionHistory(Of ServiceModelRequisitionHistory)
        Implements Global.Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Fields "

        ''' <summary>
        ''' Managed property caching the line list; it stays Nothing until the first LineList read
        ''' and returns to Nothing after InvalidateData.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelRequisitionLineInfoList) = RegisterProperty(Of ServiceModelRequisitionLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Properties "

        Public ReadOnly Property LineList As ServiceModelRequisitionLineInfoList
            Get
                ' ReadProperty tests the cache without authorization checks; GetProperty applies
                ' them when returning. Two reads of LineList with no invalidation between them hit
                ' the database once.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelRequisitionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Only resets the cache; the query runs on the next LineList access, not here.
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
    Public NotInheritable Class ServiceModelRequisitionLineInfo
        Inherits ServiceModelTransactionLineInfo(Of ServiceModelRequisitionLineInfo)


#Region " Properties "

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reads only the current row; advancing the reader is left to the list's loop.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceModelRequisitionLineInfo
            Return DataPortal.FetchChild(Of ServiceModelRequisitionLineInfo)(edr)
        End Function

        Public Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The transaction type is a constant for these lines, while the transaction id and
            ' number come from the requisition columns rather than generic transaction columns.
            LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseRequisition)
            LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseRequisition)
            LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseRequisitionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseRequisitionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' Party type is fixed to Supplier, and the party id, code and name are taken from the
            ' supplier columns.
            LoadProperty(_PartyObjectTypeProperty, ObjectType.Supplier)
            LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            ' The item's Id is the requisition-line key; TransactionId holds the requisition it
            ' belongs to.
            LoadProperty(_IdProperty, edr.GetInteger("PurchaseRequisitionLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' Cost columns fill the shared price properties: UnitCost goes to exclusive unit cost,
            ' UnitCostIncl to inclusive, and Cost to extended price.
            LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitCost"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitCostIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Cost"))
            LoadProperty(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))

            ' Each lookup is loaded as id, code and description from the same row, so display
            ' needs no further query.
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' Number and reference of the purchase order linked to the requisition line, read as
            ' text from the row.
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

            ' Status is converted from the numeric StatusId column into PurchaseRequisitionStatus,
            ' unlike the quote line's text status.
            LoadProperty(_RequisitionStatusProperty, edr.GetEnum(Of PurchaseRequisitionStatus)("StatusId"))

        End Sub

#End Region

    End Class

    <Serializable()> _
    Public NotInheritable Class ServiceModelRequisitionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelRequisitionLineInfoList, ServiceModelRequisitionLineInfo)

#Region " Business Methods "

#End Region

#Region " Shared Factory Methods "

        ''' <summary>
        ''' Private so lists come only from GetList through the data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend so the fetch can be started only from within this assembly, for example by the
        ''' history's LineList.
        ''' </summary>
        Friend Shared Function GetList(ServiceModelId As Integer, startDate As DateTime, endDate As DateTime) As ServiceModelRequisitionLineInfoList
            Return DataPortal.Fetch(Of ServiceModelRequisitionLineInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ServiceModelTransactionViewCriteria)
            ' The list is opened and events muted for the duration of the load, then locked and
            ' restored after the last row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using connection As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = connection.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelRequisitionHistory]"
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Items are added in the procedure's row order; no matching requisitions
                        ' yields an empty, locked list.
                        Do While edr.Read
                            Me.Add(ServiceModelRequisitionLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

End Namespace
