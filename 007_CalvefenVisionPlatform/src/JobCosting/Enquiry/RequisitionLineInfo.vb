' Defines read-only requisition line rows for a job enquiry and the list that loads them.
' RequisitionLineInfoList.GetList wraps a job id and date bounds in private criteria. Its
' DataPortal_Fetch joins the requisition line view to the requisition header view, keeps posted
' headers whose transaction date falls in the inclusive range, and turns each row into a
' RequisitionLineInfo through GetObject and Child_Fetch. Each line maps reader columns onto
' registered properties once and exposes them read-only. It answers the transaction-line viewer
' and enquiry-detail interfaces with fixed purchase-requisition values and names its supplier as
' the linked object. The list is unlocked only while rows are being added.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Enquiry

#Region " Information Objects "

    ''' <summary>
    ''' One requisition line, joined with its header, supplier, tax code, analysis code, project and
    ''' unit-of-measure text. Every value is loaded in Child_Fetch, and no public setter exists
    ''' afterwards.
    ''' </summary>
    <Serializable()> _
    Public Class RequisitionLineInfo
        Inherits Core.CalvefenReadOnlyBase(Of RequisitionLineInfo)
        Implements ITransactionLineViewerInfo, Core.IEnquiryDetail

#Region " Property Registration "


        ''' <summary>
        ''' Each PropertyInfo ties a property name to its backing slot. Child_Fetch fills the slots
        ''' with LoadProperty, and the getters read them back with GetProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceExclusive)
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Private Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SupplierId)
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceInclusive)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode)
        Private Shared ReadOnly _SupplierDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierDescription)
        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        ''' <summary>
        ''' These fields are Protected rather than Private, so derived classes can reach the
        ''' unit-of-measure, source-order and object registrations.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' Stored as the enum, converted from the numeric StatusId column during the fetch.
        ''' </summary>
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of PurchaseRequisitionStatus)(Function(c) c.Status)
        Private Shared ReadOnly _AssessedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssessedBy)
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderNumber)
        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderReference)
        ''' <summary>
        ''' The lambda casts to Core.IEnquiryDetail because ObjectId and ObjectType are reachable
        ''' only through that interface. Their private implementations below return SupplierId and
        ''' the Supplier type directly.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) CType(c, Core.IEnquiryDetail).ObjectId)
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) CType(c, Core.IEnquiryDetail).ObjectType)

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' The line's own id doubles as the viewer's TransactionLineId. TransactionId holds the
        ''' parent requisition instead.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The parent requisition id, read from the PurchaseRequisitionId column. The
        ''' enquiry-detail TransactionId returns the same value.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed for every row, since this type reads only purchase requisition lines.
        ''' </summary>
        Public ReadOnly Property TransactionType() As Core.Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.TransactionType.PurchaseRequisition
            End Get
        End Property

        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Public ReadOnly Property SupplierId() As Integer
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNumber() As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryDate() As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built from the fixed TransactionType by turning its enum name into display text with
        ''' ToFriendlyName.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property SupplierCode() As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SupplierDescription() As String
            Get
                Return GetProperty(_SupplierDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property Status() As PurchaseRequisitionStatus
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' The "g" format yields the enum member name for a defined status, which ToFriendlyName
        ''' then makes readable.
        ''' </summary>
        Public ReadOnly Property StatusName() As String
            Get
                Return CType(Me.Status, PurchaseRequisitionStatus).ToString("g").ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property AssessedBy() As String
            Get
                Return GetProperty(_AssessedByProperty)
            End Get
        End Property

        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderNumber() As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderReference() As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

#End Region


#Region " IEnquiryDetail "

        ''' <summary>
        ''' The enquiry-detail view receives 0 here, not the LineNumber property loaded from LineNo.
        ''' </summary>
        Private ReadOnly Property iLineNumber() As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Always PurchaseRequisition, never Nothing, even though the interface type allows
        ''' Nothing.
        ''' </summary>
        Private ReadOnly Property iTransactionType() As Nullable(Of Core.Enumerations.TransactionType) Implements Core.IEnquiryDetail.TransactionType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.TransactionType.PurchaseRequisition
            End Get
        End Property

        ''' <summary>
        ''' Passes the real parent requisition id through, unlike the zeroed members around it.
        ''' </summary>
        Private ReadOnly Property iTransactionId() As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction is reported: the type is Nothing here and the id below is 0.
        ''' </summary>
        Private ReadOnly Property iAlternateTransactionType() As Nullable(Of TransactionType) Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property iAlternateTransactionId() As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The linked object is the line's supplier; this id pairs with ObjectType.Supplier below.
        ''' </summary>
        Private ReadOnly Property iObjectId() As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return SupplierId
            End Get
        End Property

        Private ReadOnly Property iObjectType() As Core.Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.Supplier
            End Get
        End Property

        ''' <summary>
        ''' No audit number or source order ids are carried, so these members return an empty string
        ''' and zeros.
        ''' </summary>
        Private ReadOnly Property iAuditNo() As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property iSourceOrderId() As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property iSourceOrderLineId() As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Protected, so instances are created through GetObject and the data portal rather than
        ''' directly.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Called once per row by the list fetch. FetchChild creates the object and runs
        ''' Child_Fetch with the same reader, which must already be positioned on the row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As RequisitionLineInfo
            Return DataPortal.FetchChild(Of RequisitionLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Copies the current row into every registered slot except ObjectId and ObjectType.
        ''' Several columns have different names from their properties: UnitCost fills
        ''' UnitPriceExclusive, Cost fills ExtendedPrice, Discount fills DiscountAmount,
        ''' SupplierName fills SupplierDescription, and PurchaseOrderNumber and
        ''' PurchaseOrderReference fill the source-order fields. Columns are read by name, so the
        ''' joined views must expose each one.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseRequisitionLineId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                ' UnitCostIncl fills the tax-inclusive unit price, next to UnitCost for the
                ' exclusive one.
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("PurchaseOrderReference"))
                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseRequisitionId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseRequisitionNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_SupplierIdProperty, .GetInteger("SupplierId"))
                LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_SupplierDescriptionProperty, .GetString("SupplierName"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_AssessedByProperty, .GetString("AssessedBy"))
                ' The status id becomes the PurchaseRequisitionStatus that StatusName formats.
                LoadProperty(_StatusProperty, .GetEnum(Of PurchaseRequisitionStatus)("StatusId"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents a list of <see cref="RequisitionLineInfo"/> objects.
    ''' </summary>
    <Serializable()> _
    Public Class RequisitionLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of RequisitionLineInfoList, RequisitionLineInfo)

#Region " Constructors "

        Private Sub New()
            'Prevent Direct Creation

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' accountId is the value matched against the line's JobId column. The criteria constructor
        ''' takes start, end and id in that order, which differs from this method's parameter order.
        ''' </summary>
        Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As RequisitionLineInfoList
            ' DataPortal.Fetch routes the criteria to the DataPortal_Fetch overload below that
            ' takes JobTransactionViewCriteria.
            Return DataPortal.Fetch(Of RequisitionLineInfoList)(New JobTransactionViewCriteria(startDate, endDate, accountId))
        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Carries the filter from GetList to DataPortal_Fetch. It is Serializable so it can cross
        ''' the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class JobTransactionViewCriteria : Inherits CriteriaBase

            Public ReadOnly Property StartDate() As Date
                Get
                    Return _StartDate
                End Get
            End Property


            Public ReadOnly Property EndDate() As Date
                Get
                    Return _EndDate
                End Get
            End Property

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _AccountId
                End Get
            End Property


            Private _StartDate As Date
            Private _EndDate As Date
            Private _AccountId As Integer

            ''' <summary>
            ''' Values are fixed at construction, and the properties expose them read-only.
            ''' </summary>
            Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer)
                _StartDate = startDate
                _EndDate = endDate
                _AccountId = accountId
            End Sub

        End Class

        ''' <summary>
        ''' Unlocks the list and suspends change notifications, streams the matching rows into it,
        ''' then locks it again and restores notifications, so bound views see one finished list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)

            Dim sqlCommand As String
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' The connection manager and the command both sit in Using blocks, so they are
            ' disposed when reading ends or throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    ' The template keeps lines of the requested job whose header is posted and
                    ' whose header transaction date lies between the two bounds, both ends
                    ' included. Only fixed identifiers are formatted into it; the job id and dates
                    ' travel as parameters.
                    sqlCommand = "SELECT L.*, H.* " & _
                               "FROM {0} L " & _
                                "INNER JOIN {1} H " & _
                                  "ON L.{2} = H.{3} " & _
                               "WHERE L.{4} = @JobId " & _
                                "AND H.{5} >= @StartDate AND H.{6} <= @EndDate " & _
                                "AND H.{7} = 1"

                    ' Fills the template. {0} and {1} are the line and header views, {2} and {3}
                    ' join them on PurchaseRequisitionId, {4} is JobId, {5} and {6} are both
                    ' TransactionDate, and {7} is IsPosted. The WHERE clause then reads L.JobId =
                    ' @JobId AND H.TransactionDate >= @StartDate AND H.TransactionDate <= @EndDate
                    ' AND H.IsPosted = 1.
                    cmd.CommandText = String.Format(sqlCommand, _
                                                    "[cr].[PurchaseRequisitionLineExpanded]", _
                                                    "[cr].[PurchaseRequisitionExpanded]", _
                                                    "PurchaseRequisitionId", _
                                                    "PurchaseRequisitionId", _
                                                    "JobId", _
                                                    "TransactionDate", _
                                                    "TransactionDate", _
                                                    "IsPosted")

                    ' The criteria's AccountId supplies @JobId. AddWithValue infers each SQL type
                    ' from the .NET value: an integer for the job and a date-time for each bound.
                    cmd.Parameters.AddWithValue("@JobId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each row read becomes one child through GetObject. A query with no rows
                    ' leaves the list empty rather than Nothing.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(RequisitionLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            ' Restored after the Using blocks, so a successful fetch returns a locked list that
            ' raises change events again.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

#End Region

End Namespace
