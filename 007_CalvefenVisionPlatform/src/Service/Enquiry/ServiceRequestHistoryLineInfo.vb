' A read-only row of a service request's transaction history, filled once from the current data
' reader row and exposed both through typed properties and, by private explicit implementations,
' through IEnquiryDetail. Child_Fetch copies columns from the row into registered properties. The
' running totals are not read from the row; the caller passes them in as it walks the reader. Rows
' with no TransactionTypeId keep zero Charge, Cost and CostOffset, are flagged bold, and report no
' transaction type through the enquiry interface.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry
    <Serializable()>
    Public NotInheritable Class ServiceRequestHistoryLineInfo
        Inherits CalvefenReadOnlyBase(Of ServiceRequestHistoryLineInfo)
        Implements IEnquiryDetail

#Region "  Properties  "

        ''' <summary>
        ''' Id holds the row's TransactionId column.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber is loaded from the reader's "Reference" column, while Reference below
        ''' comes from "ExternalReference", so keep this mapping in mind when changing either
        ''' property.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, and left as Nothing when the TransactionTypeId column is DBNull. That Nothing
        ''' drives DisplayLineBolded, the skipped amount loads in Child_Fetch and the
        ''' IEnquiryDetail.TransactionType result.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As TransactionType?
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Charge, Cost and CostOffset keep the Decimal default of zero for rows whose
        ''' TransactionTypeId is Nothing, because Child_Fetch loads them only for typed rows.
        ''' </summary>
        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge() As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The running values are cumulative sums supplied by the list fetch rather than read from
        ''' the row, and each line holds the totals up to and including its own row.
        ''' </summary>
        Private Shared ReadOnly _RunningChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCharge)
        Public ReadOnly Property RunningCharge() As Decimal
            Get
                Return GetProperty(_RunningChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public ReadOnly Property Cost() As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
        End Property

        Private Shared ReadOnly _RunningCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCost)
        Public ReadOnly Property RunningCost() As Decimal
            Get
                Return GetProperty(_RunningCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostOffset)
        Public ReadOnly Property CostOffset() As Decimal
            Get
                Return GetProperty(_CostOffsetProperty)
            End Get
        End Property

        Private Shared ReadOnly _RunningCostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningCostOffset)
        Public ReadOnly Property RunningCostOffset() As Decimal
            Get
                Return GetProperty(_RunningCostOffsetProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived on each read rather than stored: running charge minus running cost, for example
        ''' 150 - 50 = 100. The running cost offset takes no part in it.
        ''' </summary>
        Public ReadOnly Property RunningTotal() As Decimal
            Get
                Return RunningCharge - RunningCost
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the "OrderId" column.
        ''' </summary>
        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        Public ReadOnly Property Order() As Integer
            Get
                Return GetProperty(_OrderProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of TransactionType?) = RegisterProperty(Of TransactionType?)(Function(c) c.ParentSourceTransactionTypeId)
        Public ReadOnly Property ParentSourceTransactionTypeId() As TransactionType?
            Get
                Return GetProperty(_ParentSourceTransactionTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DisplayLineBoldedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DisplayLineBolded)
        Public ReadOnly Property DisplayLineBolded As Boolean
            Get
                ' Computed from TransactionTypeId on each read: true exactly when the row has no
                ' transaction type.
                Return Not TransactionTypeId.HasValue
            End Get
        End Property

        ''' <summary>
        ''' The order, order line and line number members of IEnquiryDetail are implemented
        ''' privately and return 0 for every history line.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryTransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                ' When TransactionTypeId is Nothing, the lifted comparison yields Nothing, which
                ' If treats as False, so untyped rows return Nothing. Typed rows with a value
                ' above -1 report the parent source's transaction type, not their own.
                If TransactionTypeId > -1 Then
                    Return ParentSourceTransactionTypeId
                End If
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                ' When TransactionTypeId is Nothing, this comparison is also Nothing and falls to
                ' the Else branch, so untyped rows return ParentSourceId. Only a type value of -1
                ' takes the first branch, where Nothing converts to 0 for an Integer.
                If TransactionTypeId = -1 Then
                    Return Nothing
                Else
                    Return ParentSourceId
                End If
            End Get
        End Property

        ''' <summary>
        ''' The alternate transaction members return Nothing, which is Nothing for the nullable type
        ''' and 0 for the Integer.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' ObjectId returns 0, and ObjectType below reports None, so history lines link to no
        ''' object through the interface.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.None
            End Get
        End Property

        ''' <summary>
        ''' Exposes the same AuditNo value through the interface.
        ''' </summary>
        Private ReadOnly Property IEnquiryAuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The constructor is protected, so instances come from the data portal through GetObject
        ''' rather than from callers.
        ''' </summary>
        Protected Sub New()

        End Sub

#Region "  Factory Methods  "

        ''' <summary>
        ''' The list fetch calls this once per reader row, with the reader still positioned on that
        ''' row. The running totals passed in already include this row's amounts.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader, RunningCharge As Decimal, RunningCost As Decimal, RunningCostOffset As Decimal) As ServiceRequestHistoryLineInfo
            Return DataPortal.FetchChild(Of ServiceRequestHistoryLineInfo)(dr, RunningCharge, RunningCost, RunningCostOffset)
        End Function

        ''' <summary>
        ''' Reads only the current row and does not advance the reader.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, RunningCharge As Decimal, RunningCost As Decimal, RunningCostOffset As Decimal)
            LoadProperty(_IdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("Reference"))
            LoadProperty(_TransactionTypeProperty, edr.GetString("TransactionType"))
            ' The guard keeps the property Nothing for DBNull, and the amount block below depends
            ' on that.
            If Not edr.IsDBNull("TransactionTypeId") Then
                LoadProperty(_TransactionTypeIdProperty, edr.GetNullableEnum(Of TransactionType)("TransactionTypeId"))
            End If

            LoadProperty(_ReferenceProperty, edr.GetString("ExternalReference"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_SourceIdProperty, edr.GetInteger("SourceId"))

            ' TransactionTypeId must be loaded before this check. Untyped rows skip Cost, Charge
            ' and CostOffset, so those amounts stay zero.
            If TransactionTypeId.HasValue Then
                LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
                LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
                LoadProperty(_CostOffsetProperty, edr.GetDecimal("CostOffset"))
            End If

            LoadProperty(_RunningChargeProperty, RunningCharge)
            LoadProperty(_RunningCostProperty, RunningCost)
            LoadProperty(_RunningCostOffsetProperty, RunningCostOffset)
            LoadProperty(_OrderProperty, edr.GetInteger("OrderId"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            LoadProperty(_ParentSourceIdProperty, edr.GetInteger("ParentSourceId"))
            ' Loaded without a DBNull check, through the nullable enum reader.
            LoadProperty(_ParentSourceTransactionTypeIdProperty, edr.GetNullableEnum(Of TransactionType)("ParentSourceTransactionTypeId"))
        End Sub

#End Region

    End Class
End Namespace
