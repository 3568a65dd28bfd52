' Provides a service item's purchase requisition history as a lazily loaded list.
' ServiceItemRequisitionHistory exposes LineList, which on first read calls
' ServiceItemRequisitionLineInfoList.GetList with the history's Id, StartDate and EndDate and
' caches the result; InvalidateData clears that cache so the next read queries again. The list
' fetches through the data portal, runs [sv].[getServiceItemRequisitionHistory], and turns each
' row into a ServiceItemRequisitionLineInfo. Each item's Child_Fetch maps requisition, supplier,
' amount, code and purchase order columns onto the shared transaction-line properties.
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq.Expressions

Namespace Service.Enquiry

    ''' <summary>
    ''' Represents the requisition transaction history of a single ServiceItem
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class ServiceItemRequisitionHistory
        Inherits ServiceItemTransactionHistory(Of ServiceItemRequisitionHistory)
        Implements IInvalidateViewData

#Region " Properties "

        ''' <summary>
        ''' Registered with a lambda, so the property name comes from LineList itself; the field
        ''' starts empty and is filled only when LineList is read.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceItemRequisitionLineInfoList) = _
            RegisterProperty(Of ServiceItemRequisitionLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As ServiceItemRequisitionLineInfoList
            Get
                ' The null test uses ReadProperty, which bypasses CSLA read authorization, while
                ' the value returned below goes through GetProperty and its checks.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' The cached list reflects the Id and date range at the moment it was loaded;
                    ' it is replaced only after the field is cleared again, as InvalidateData
                    ' does.
                    LoadProperty(_LineListProperty, ServiceItemRequisitionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Setting the field to Nothing is enough to force a reload, because LineList fetches again
        ''' whenever it finds the field empty.
        ''' </summary>
        Public Overrides Sub InvalidateData()

            ' The CType gives Nothing the list type so that the generic LoadProperty can infer its
            ' type argument.
            LoadProperty(_LineListProperty, CType(Nothing, ServiceItemRequisitionLineInfoList))

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents a requisition history item on a ServiceItem.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemRequisitionLineInfo
        Inherits ServiceItemTransactionLineInfo(Of ServiceItemRequisitionLineInfo)

#Region " Data Access "

        ''' <summary>
        ''' Load a ServiceItemRequisitionLineInfo object from the data reader.
        ''' </summary>
        ''' <param name="edr">The data reader.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Requisition rows have no type column, so the transaction type is fixed to
            ' PurchaseRequisition.
            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseRequisition)
            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseRequisition)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseRequisitionId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseRequisitionNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' The party on a requisition is a supplier, matching the SupplierId, SupplierCode and
            ' SupplierName columns read next.
            Me.LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Supplier)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            ' Lines
            Me.LoadProperty(_IdProperty, edr.GetInteger("PurchaseRequisitionLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))

            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            Me.LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            Me.LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            ' Requisitions are costed, so the UnitCost, UnitCostIncl and Cost columns fill the
            ' same unit and extended price properties that quote lines fill from their charge
            ' columns.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitCost"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitCostIncl"))
            Me.LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Cost"))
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
            Me.LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            ' The purchase order number and reference returned with the row are stored as the
            ' line's source order fields.
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

            ' The numeric StatusId column is converted to the PurchaseRequisitionStatus
            ' enumeration by GetEnum, whereas quote lines keep their status as text.
            Me.LoadProperty(_RequisitionStatusProperty, edr.GetEnum(Of Enumerations.PurchaseRequisitionStatus)("StatusId"))

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Readonly list of requisition transactions.
    ''' </summary>
    <Serializable()> _
Public NotInheritable Class ServiceItemRequisitionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemRequisitionLineInfoList, ServiceItemRequisitionLineInfo)

#Region " Business Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Private, so lists are built only through GetList and the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Called by ServiceItemRequisitionHistory.LineList; the criteria carry the service item id
        ''' and both dates to the stored procedure parameters of the same names.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceItemId As Integer, ByVal startDate As Date, ByVal endDate As Date) As ServiceItemRequisitionLineInfoList

            Return DataPortal.Fetch(Of ServiceItemRequisitionLineInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))

        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As ServiceItemTransactionViewCriteria)

            ' The list is opened for writing only while rows are added, with change events held
            ' back; both are switched back after the connection has been released.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = System.Data.CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItemRequisitionHistory]"

                    With criteria
                        cmd.Parameters.AddWithValue("@ServiceItemId", .ServiceItemId)
                        cmd.Parameters.AddWithValue("@StartDate", .StartDate)
                        cmd.Parameters.AddWithValue("@EndDate", .EndDate)
                    End With

                    ' The reader, command and connection manager are disposed by the Using blocks
                    ' in reverse order of creation.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' GetObject receives the reader positioned on the row just read, and
                            ' one requisition line is added per row; no rows leaves the list
                            ' empty.
                            Me.Add(ServiceItemRequisitionLineInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
