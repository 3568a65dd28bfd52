' Gives a fixed asset's purchase-requisition history. An enquiry object takes the date window and
' asset Id from the shared base and fetches its lines on first read through a read-only list. The
' list runs one stored procedure with the asset Id and dates, and turns each returned row into a
' line typed as a purchase requisition. Each line carries the common transaction fields plus
' requisition status, approval group, assessor and purchase order number and reference.
' InvalidateData clears the cached list so the next read queries again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace FixedAssets.Enquiry

<Serializable()> _
Public Class RequisitionHistory
    Inherits FixedAssetTransactionHistory(Of RequisitionHistory)

#Region " Properties "

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of RequisitionLineInfoList) = RegisterProperty(Of RequisitionLineInfoList)(Function(c) c.LineList)
    Public ReadOnly Property LineList() As RequisitionLineInfoList
        Get
            ' The list is fetched once for the StartDate, EndDate and Id current at that moment,
            ' and is reused until InvalidateData sets it back to Nothing.
            If ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, RequisitionLineInfoList.GetList(StartDate, EndDate, Id))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property

#End Region

#Region " Method "

    Public Overrides Sub InvalidateData()
        LoadProperty(_LineListProperty, DirectCast(Nothing, RequisitionLineInfoList))
    End Sub

#End Region

End Class

''' <summary>
''' Adds requisition-only read-only fields to the shared line type. They are filled only from a data
''' row.
''' </summary>
<Serializable()> _
Public Class RequisitionLineInfo
    Inherits FixedAssetTransactionLineInfo(Of RequisitionLineInfo)

#Region " Properties "

    Protected Shared ReadOnly _StatusProperty As PropertyInfo(Of Enumerations.PurchaseRequisitionStatus) = RegisterProperty(Of Enumerations.PurchaseRequisitionStatus)(Function(c) c.Status)
    Public ReadOnly Property Status() As Enumerations.PurchaseRequisitionStatus
        Get
            Return GetProperty(_StatusProperty)
        End Get
    End Property

    ''' <summary>
    ''' Derived on each read from Status. Format "g" gives the enum member's name, or its number
    ''' when the value matches no member, and ToFriendlyName is then applied to that text.
    ''' </summary>
    Public ReadOnly Property StatusName() As String
        Get
            Return Status.ToString("g").ToFriendlyName
        End Get
    End Property

    Private Shared ReadOnly _ApprovalGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroupCode)
    Public ReadOnly Property ApprovalGroupCode() As String
        Get
            Return GetProperty(_ApprovalGroupCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ApprovalGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroupDescription)
    Public ReadOnly Property ApprovalGroupDescription() As String
        Get
            Return GetProperty(_ApprovalGroupDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _AssessedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssessedBy)
    Public ReadOnly Property AssessedBy() As String
        Get
            Return GetProperty(_AssessedByProperty)
        End Get
    End Property

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Maps one row. Unlike the saved-transaction line, the type is fixed to PurchaseRequisition
    ''' rather than read from the row, and the Id and number come from the requisition columns.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseRequisition)

        LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseRequisitionId"))
        LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseRequisitionNumber"))
        LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
        LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
        LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
        LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
        LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
        LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
        LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
        LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
        LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
        LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

        LoadProperty(_IdProperty, edr.GetInteger("PurchaseRequisitionLineId"))
        LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
        LoadProperty(_NotesProperty, edr.GetString("Notes"))
        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))

        LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
        LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
        LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
        LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
        LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))

        LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
        LoadProperty(_TotalProperty, edr.GetDecimal("Total"))

        LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
        LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

        LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

        ' The status enum is read from the StatusId column. The last two columns fill the
        ' inherited source-order fields.
        LoadProperty(_StatusProperty, edr.GetEnum(Of Enumerations.PurchaseRequisitionStatus)("StatusId"))
        LoadProperty(_ApprovalGroupCodeProperty, edr.GetString("ApprovalGroupCode"))
        LoadProperty(_ApprovalGroupDescriptionProperty, edr.GetString("ApprovalGroupDescription"))
        LoadProperty(_AssessedByProperty, edr.GetString("AssessedBy"))
        LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
        LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

    End Sub

#End Region

End Class

''' <summary>
''' Read-only list of requisition lines for one asset and date window, built only through GetList.
''' </summary>
<Serializable()> _
Public Class RequisitionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of RequisitionLineInfoList, RequisitionLineInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Private, so callers must go through GetList and the data portal.
    ''' </summary>
    Private Sub New()
        ' prevent direct creation
    End Sub

    ''' <summary>
    ''' Reached from RequisitionHistory.LineList. The arguments are bundled into one criteria
    ''' object, which the data portal routes to DataPortal_Fetch.
    ''' </summary>
    Friend Shared Function GetList(ByVal startDate As Date, ByVal endDate As Date, ByVal fixedAssetId As Integer) As RequisitionLineInfoList

        Return DataPortal.Fetch(Of RequisitionLineInfoList)(New FixedAssetTransactionViewCriteria(startDate, endDate, fixedAssetId))

    End Function

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As FixedAssetTransactionViewCriteria)

        ' The list is read-only once built, so adding is switched on only while rows are loaded.
        ' List-changed events are held back so bound views are not told about every single add.
        Me.IsReadOnly = False

        Me.RaiseListChangedEvents = False

        ' The connection, command and reader are each disposed by their Using block when it ends.
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cm = cn.Connection.CreateCommand

                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[fa].[getFixedAssetRequisitionLines]"

                ' The three parameters come straight from the criteria built in GetList, so the
                ' window is the one current when LineList was first read.
                cm.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
                cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)

                    While edr.Read

                        ' Each row becomes one line, in the order the procedure returns them, and
                        ' none are filtered here.
                        Me.Add(FixedAssetTransactionLineInfo(Of RequisitionLineInfo).GetObject(edr, Enumerations.TransactionType.PurchaseRequisition))

                    End While

                End Using

            End Using

        End Using

        ' Both flags are reset only after the reader has been read to the end.
        Me.IsReadOnly = True

        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
