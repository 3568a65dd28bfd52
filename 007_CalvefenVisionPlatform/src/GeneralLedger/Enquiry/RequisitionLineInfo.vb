Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger.Enquiry

    <Global.System.Serializable()> _
    Public Class RequisitionLineInfo
        Inherits CalvefenReadOnlyBase(Of RequisitionLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " Properties "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId)
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            <DebuggerStepThrough()> Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Supplier)
        Public ReadOnly Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SupplierCode)
        Public ReadOnly Property SupplierCode As String
            Get
                Return GetProperty(_SupplierCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SupplierDescription)
        Public ReadOnly Property SupplierDescription As String
            Get
                Return GetProperty(_SupplierDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode)
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription)
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode)
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.DeliveryDate)
        Public ReadOnly Property DeliveryDate As DateTime
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Total)
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.HeaderId)
        Public ReadOnly Property HeaderId As Integer
            Get
                Return GetProperty(_HeaderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.CreatedOn)
        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.TransactionDate)
        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of PurchaseRequisitionStatus)(Function(p) p.Status)
        Public ReadOnly Property Status As PurchaseRequisitionStatus
            Get
                Return GetProperty(_StatusProperty)
            End Get
        End Property

        Public ReadOnly Property StatusName As String
            Get
                Return Me.Status.ToString("g").ToFriendlyName()
            End Get
        End Property

        Protected Shared ReadOnly _AssessedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AssessedBy)
        Public ReadOnly Property AssessedBy As String
            Get
                Return GetProperty(_AssessedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ApprovalGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ApprovalGroupCode)
        Public ReadOnly Property ApprovalGroupCode As String
            Get
                Return GetProperty(_ApprovalGroupCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ApprovalGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ApprovalGroupDescription)
        Public ReadOnly Property ApprovalGroupDescription As String
            Get
                Return GetProperty(_ApprovalGroupDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType Implements Calvefen.Vision.Platform.Common.Enquiry.ITransactionLineViewerInfo.TransactionType
            Get
                Return TransactionType.PurchaseRequisition
            End Get
        End Property

        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            <DebuggerStepThrough()> Get
                Return Me.TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceOrderNumber)
        Public ReadOnly Property SourceOrderNumber As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceOrderReference)
        Public ReadOnly Property SourceOrderReference As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

#Region " IEnquiryDetail "

        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TransactionType1 As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType.PurchaseRequisition
            End Get
        End Property

        Private ReadOnly Property TransactionId1 As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Supplier
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.Supplier
            End Get
        End Property

        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#End Region

#Region " Constructor "

        Protected Sub New()
        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As RequisitionLineInfo
            Return DataPortal.FetchChild(Of RequisitionLineInfo)(edr)
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("PurchaseRequisitionLineId"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                Me.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                Me.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                Me.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                Me.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                Me.LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                Me.LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                Me.LoadProperty(_TotalProperty, .GetDecimal("Total"))
                Me.LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                Me.LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                Me.LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                Me.LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                Me.LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                Me.LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                Me.LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                Me.LoadProperty(_NotesProperty, .GetString("Notes"))
                Me.LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseRequisitionId"))
                Me.LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseRequisitionId"))
                Me.LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
                Me.LoadProperty(_SupplierDescriptionProperty, .GetString("SupplierName"))
                Me.LoadProperty(_SupplierCodeProperty, .GetString("SupplierCode"))
                Me.LoadProperty(_AssessedByProperty, .GetString("AssessedBy"))
                Me.LoadProperty(_ApprovalGroupCodeProperty, .GetString("ApprovalGroupCode"))
                Me.LoadProperty(_ApprovalGroupDescriptionProperty, .GetString("ApprovalGroupDescription"))
                Me.LoadProperty(_StatusProperty, .GetEnum(Of PurchaseRequisitionStatus)("StatusId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("PurchaseRequisitionNumber"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                Me.LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
                Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))
            End With

        End Sub


        Private Sub FetchPurchaseOrder(edr As ExtendedSafeDataReader)
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class RequisitionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of RequisitionLineInfoList, RequisitionLineInfo)


#Region "Business Methods"

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region "Data Access & Factory"

        Friend Shared Function GetList(ByVal AccountId As Integer, ByVal StartDate As Date, ByVal EndDate As Date) As RequisitionLineInfoList
            Return DataPortal.Fetch(Of RequisitionLineInfoList)(New AccountTransactionViewCriteria(StartDate, EndDate, AccountId))
        End Function

#End Region

        <Serializable()>
        Private Class AccountTransactionViewCriteria
            Inherits CriteriaBase

#Region "Properties"

            Private _StartDate As DateTime
            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return Me._StartDate
                End Get
            End Property

            Private _EndDate As DateTime
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return Me._EndDate
                End Get
            End Property

            Private _AccountId As Integer
            Public ReadOnly Property AccountId As Integer
                Get
                    Return Me._AccountId
                End Get
            End Property


#End Region

#Region "Constructors"

            Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer)
                Me._StartDate = startDate
                Me._EndDate = endDate
                Me._AccountId = accountId
            End Sub

#End Region

        End Class

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As AccountTransactionViewCriteria)

            'raise no events for effeciency
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            'fetch the data
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT POLE.*,
                                    POE.{0},
                                    POE.{1},
                                    POE.{2},
                                    POE.{3},
                                    POE.{4},
                                    POE.{5},
                                    POE.{6},
                                    POE.{7},
                                    POE.{8},
                                    POE.{9},
                                    POE.{10},
                                    POE.{11},
                                    POE.{12},
                                    POE.{13},
                                    POE.{14}
                               FROM {15} POLE
                              INNER JOIN {16} POE
                                 ON POLE.{17} = POE.{18}
                              WHERE POLE.{19} = @AccountId
                                AND POE.{20} >= @StartDate
                                AND POE.{21} <= @EndDate
                                AND POE.{22} = 1",
                            "PurchaseRequisitionNumber", "CreatedOn", "CreatedBy", "LastModifiedOn",
                            "LastModifiedBy", "Reference", "TransactionDate",
                            "SupplierId", "SupplierCode", "SupplierName", "AssessedBy", "StatusId",
                            "ApprovalGroupCode", "ApprovalGroupDescription",
                            "HasDocument", "[cr].[PurchaseRequisitionLineExpanded]", "[cr].[PurchaseRequisitionExpanded]", "PurchaseRequisitionId", "PurchaseRequisitionId",
                            "AccountId", "TransactionDate", "TransactionDate", "IsPosted")

                    With cmd.Parameters
                        .AddWithValue("@AccountId", criteria.AccountId)
                        .AddWithValue("@StartDate", criteria.StartDate)
                        .AddWithValue("@EndDate", criteria.EndDate)
                    End With

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(RequisitionLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

    End Class

#Region " Order History "

    <Global.System.Serializable()> _
    Public Class OrderHistory
        Inherits CalvefenBusinessBase(Of OrderHistory)
        Implements IInvalidateViewData


#Region " Properties "

        ''' <summary>
        ''' Maintains metadata about <see cref="StartDate"/> property.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        ''' <summary>
        ''' The date from which the Account must be viewed
        ''' </summary>
        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set

        End Property


        ''' <summary>
        ''' Maintains metadata about <see cref="EndDate"/> property.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        ''' <summary>
        ''' Gets or sets the end date.
        ''' </summary>
        ''' <value>The end date.</value>
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set

        End Property

        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(p) p.DateRange)
        ''' <summary>
        ''' Gets or sets the date range choice.
        ''' </summary>
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property


        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        ''' <summary>
        ''' Gets a unique identifier value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OrderLineInfoList) = RegisterProperty(Of OrderLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' Get a list of all the line item transcations for this Order
        ''' </summary>
        Public ReadOnly Property LineList() As OrderLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, OrderLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property


#End Region

#Region " Business Methods "

#Region " Shared Business Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            'Start/End date range
            ValidationRules.AddRule(Of OrderHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            'SetStartEndDate
            ValidationRules.AddRule(Of OrderHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        Private Shared Function ValidateStartEnd(target As OrderHistory, e As Csla.Validation.RuleArgs) As Boolean

            'start date <= end date
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                ValidateStartEnd = False
            Else
                ValidateStartEnd = True
            End If

        End Function

        ''' <summary>
        ''' Sets the start and end date if a particular date range is selected
        ''' </summary>
        ''' <param name="target">The target.</param>
        ''' <param name="e">The <see cref="Csla.Validation.RuleArgs" /> instance containing the event data.</param>
        Private Shared Function SetStartEndDate(target As OrderHistory, e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            End Select

            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True

        End Function

#End Region

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            'Trap StartDate / EndDate property
            If (propertyName = _StartDateProperty.Name) OrElse (propertyName = _EndDateProperty.Name) Then
                If Me.DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OrderHistory, Integer))

            Me.LoadProperty(_IdProperty, criteria.Value)

            Me.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            Me.ValidationRules.CheckRules(_DateRangeProperty.Name)

            Me.InvalidateData()

        End Sub
#End Region

#Region " Constructor "

        Private Sub New()
            'requires use of factory method
        End Sub

#End Region

#Region " Mark for Invalidation "

        ''' <summary>
        ''' Clears the line list in order to pick up changes made since fetch
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            'clear the list
            Me.LoadProperty(_LineListProperty, DirectCast(Nothing, OrderLineInfoList))
        End Sub

#End Region

    End Class

#End Region


End Namespace
