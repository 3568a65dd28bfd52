' Loads read-only purchase requisition lines for one supplier within a date range and exposes them
' as a list. GetList wraps the supplier id and dates in criteria and sends them through the CSLA
' data portal, which runs DataPortal_Fetch on the list. DataPortal_Fetch calls a stored procedure
' and, for each row, adds a line built by GetObject with the PurchaseRequisition transaction type.
' Child_Fetch is the per-row loader: it copies the reader's current row into the line's registered
' properties, including the requisition-only status, assessor and approval group.
Imports Csla
Imports System
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Factories
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.ServiceProxy
Imports Calvefen.Vision.Platform.Extensions


Namespace Creditors.Enquiry

  <Serializable()>
  Public Class PurchaseRequisitionLineInfo
    Inherits PurchaseTransactionLineInfo(Of PurchaseRequisitionLineInfo)

    ''' <summary>
    ''' Registered so CSLA can store the status; Child_Fetch fills it from the StatusId column.
    ''' </summary>
    Protected Shared ReadOnly _StatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of PurchaseRequisitionStatus)(Function(c) c.Status)
    ''' <summary>
    ''' Gets the Status of the Purchase Requisitions
    ''' </summary>
    ''' <value>The status of the Purchase Requisition</value>
    Public ReadOnly Property Status() As PurchaseRequisitionStatus
      Get
        Return GetProperty(_StatusProperty)
      End Get
    End Property
    ''' <summary>
    ''' Format "g" gives the enum member's name, or its number when the value matches no member;
    ''' ToFriendlyName then turns that text into a display label.
    ''' </summary>
    Public ReadOnly Property StatusName As String
      Get
        Return Status.ToString("g").ToFriendlyName
      End Get
    End Property


    ''' <summary>
    ''' Has no setter; Child_Fetch fills it from the AssessedBy column of the same row.
    ''' </summary>
    Protected Shared ReadOnly _AssessedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssessedBy)
    Public ReadOnly Property AssessedBy() As String
      Get
        Return GetProperty(_AssessedByProperty)
      End Get
    End Property

    ''' <summary>
    ''' Filled together with the description from the ApprovalGroupCode and ApprovalGroupDescription
    ''' columns.
    ''' </summary>
    Protected Shared ReadOnly _ApprovalGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroupCode)
    ''' <summary>
    ''' Gets the approval group code of the line
    ''' </summary>
    ''' <value>The value of the approval group code</value>
    Public ReadOnly Property ApprovalGroupCode() As String
      Get
        Return GetProperty(_ApprovalGroupCodeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _ApprovalGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ApprovalGroupDescription)
    ''' <summary>
    ''' Gets the description for the approval group code
    ''' </summary>
    ''' <value>The value of the description</value>
    Public ReadOnly Property ApprovalGroupDescription() As String
      Get
        Return GetProperty(_ApprovalGroupDescriptionProperty)
      End Get
    End Property


    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Reads only the row the reader is already on and never advances it, so the caller controls
    ''' the Read loop. The transaction type comes from the caller rather than from a column.
    ''' </summary>
    Private Sub Child_Fetch(edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader, purchaseTransactionType As TransactionType)
      With edr
        LoadProperty(_TransactionTypeProperty, purchaseTransactionType)
        LoadProperty(_IdProperty, .GetInteger("PurchaseRequisitionLineId"))
        LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
        ' The line type is read as a nullable enum, and the Select Case below depends on it.
        LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of PurchaseLineType)("PurchaseLineTypeId"))
        ' The line type picks which columns feed the shared account, code and description
        ' properties. A type with no Case here loads none of them and leaves the object type
        ' unset.
        Select Case AccountType
          ' Both job line types read the same job columns.
          Case PurchaseLineType.JC, PurchaseLineType.JS
            LoadProperty(_AccountProperty, .GetInteger("JobId"))
            LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
            LoadProperty(_ObjectTypeProperty, ObjectType.Job)
          Case PurchaseLineType.GL
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
            LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
            LoadProperty(_ObjectTypeProperty, ObjectType.Account)
          Case PurchaseLineType.SV
            LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
            LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
            LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
            LoadProperty(_ObjectTypeProperty, ObjectType.ServiceRequest)
          ' Only the two product line types load unit of measure values; every other type leaves
          ' them unset.
          Case PurchaseLineType.IC, PurchaseLineType.SP
            LoadProperty(_AccountProperty, .GetInteger("ProductId"))
            LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
            LoadProperty(_ObjectTypeProperty, ObjectType.Product)
          Case PurchaseLineType.FA
            LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
            LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))
            LoadProperty(_ObjectTypeProperty, ObjectType.FixedAsset)
        End Select
        ' These columns are read for every line type, whatever branch ran above.
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))

        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

        LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
        ' Money values come from the Foreign columns, so they hold amounts in the transaction
        ' currency. The inclusive unit cost comes from its own column rather than being worked out
        ' here.
        LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
        LoadProperty(_CostProperty, .GetDecimal("ForeignCost"))
        LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
        LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))

        LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, .GetDecimal("ForeignDiscount"))

        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
        LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))

        ' Only the delivery date is nullable; the created, modified and transaction dates below
        ' are read as non-nullable.
        LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
        LoadProperty(_NotesProperty, .GetString("Notes"))

        LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
        LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
        LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
        LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
        LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
        LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

        ' Links the line to its parent requisition through the PurchaseRequisitionId column.
        LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseRequisitionId"))

        'set source properties to zero for consistency
        LoadProperty(_SourceOrderIdProperty, 0)
        LoadProperty(_SourceOrderLineIdProperty, 0)
        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
        ' The order ids were zeroed above, but the order number and reference are still read from
        ' the purchase order columns.
        LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
        LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))
        ' The requisition number fills the shared transaction number property.
        LoadProperty(_TransactionNumberProperty, .GetString("PurchaseRequisitionNumber"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

        LoadProperty(_AssessedByProperty, .GetString("AssessedBy"))
        LoadProperty(_ApprovalGroupCodeProperty, .GetString("ApprovalGroupCode"))
        LoadProperty(_ApprovalGroupDescriptionProperty, .GetString("ApprovalGroupDescription"))
        ' Unlike the nullable line type, the status is read with GetEnum, so this column is
        ' treated as required.
        LoadProperty(_StatusProperty, .GetEnum(Of PurchaseRequisitionStatus)("StatusId"))

      End With

    End Sub

  End Class


  ''' <summary>
  ''' A read-only CSLA list of requisition lines, filled only through GetList.
  ''' </summary>
  <Serializable()>
  Public Class PurchaseRequisitionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of PurchaseRequisitionLineInfoList, PurchaseRequisitionLineInfo)

    ''' <summary>
    ''' Private, so instances come only from the data portal via GetList.
    ''' </summary>
    Private Sub New()

    End Sub

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so only code in the same assembly can call it. The criteria constructor takes start
    ''' date, end date and then supplier id, which differs from this method's own parameter order.
    ''' </summary>
    Friend Shared Function GetList(SupplierId As Integer, StartDate As Date, EndDate As Date) As PurchaseRequisitionLineInfoList
      Dim _List As PurchaseRequisitionLineInfoList
      _List = DataPortal.Fetch(Of PurchaseRequisitionLineInfoList)(New SupplierTransactionViewCriteria(StartDate, EndDate, SupplierId))
      Return _List
    End Function


#End Region

#Region " Data Access "

    ''' <summary>
    ''' The data portal picks this method because its parameter type matches the
    ''' SupplierTransactionViewCriteria that GetList passes.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SupplierTransactionViewCriteria)
      ' The list must be writable for Add to work. Turning off change events stops a ListChanged
      ' event from firing for every row added.
      MyBase.IsReadOnly = False
      MyBase.RaiseListChangedEvents = False


      ' The Using blocks dispose the reader, command and connection in reverse order once the rows
      ' are read.
      Using cn = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          ' The stored procedure has to return every column that Child_Fetch reads by name,
          ' whatever the line type.
          cmd.CommandText = "[cr].[getSupplierRequisitionHistoryLines]"
          cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

          Using edr As New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            ' Each row becomes one line, added in the order the procedure returns them; no rows
            ' gives an empty list.
            While edr.Read
              Me.Add(PurchaseRequisitionLineInfo.GetObject(edr, TransactionType.PurchaseRequisition))
            End While
          End Using
        End Using

      End Using

      ' Runs after the fill, so callers get a locked list and change events resume only once every
      ' row is in.
      MyBase.IsReadOnly = True
      MyBase.RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
