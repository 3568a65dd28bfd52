' Represents one read-only line of a supplier's transaction history, filled from a single data
' reader row plus a running total computed by the caller. GetObject hands the reader and the total
' to the CSLA child data portal, which calls Child_Fetch and then Fetch to copy columns into
' properties. Rows with a DBNull TransactionTypeId keep that property as Nothing and Debit and
' Credit as zero. DisplayLineBolded treats such rows as balance lines. The private IEnquiryDetail
' members map the line onto the shared enquiry interface, with several members returning fixed
' values.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class TransactionLineInfo
        Inherits CalvefenReadOnlyBase(Of TransactionLineInfo)
        Implements Core.IEnquiryDetail


#Region "Properties"

        ''' <summary>
        ''' Shadows the base Id property so that Id reads this class's field, which is loaded from
        ''' the TransactionId column.
        ''' </summary>
        Protected Shared Shadows ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Get the ID of Transaction
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Get Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the row's Reference column, whereas the Reference property below is loaded
        ''' from ExternalReference.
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

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Get Transaction Date
        ''' </summary>
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing when the column is DBNull. Fetch uses it to decide whether to load Debit
        ''' and Credit, and DisplayLineBolded uses it to spot balance rows.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Nullable(Of Enumerations.TransactionType)) = RegisterProperty(Of Nullable(Of Enumerations.TransactionType))(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As Nullable(Of Enumerations.TransactionType)
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from ForeignDebit only when TransactionTypeId has a value; otherwise it stays 0.
        ''' Credit follows the same rule with ForeignCredit.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not read from the row: it is the cumulative value the calling list passes into
        ''' GetObject.
        ''' </summary>
        Private Shared ReadOnly _RunningTotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RunningTotal)
        Public ReadOnly Property RunningTotal() As Decimal
            Get
                Return GetProperty(_RunningTotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the OrderId column.
        ''' </summary>
        Private Shared ReadOnly _OrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        Public ReadOnly Property Order() As Integer
            Get
                Return GetProperty(_OrderProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        ''' <summary>
        ''' Get Audit No.
        ''' </summary>
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Exposed through IEnquiryDetail as TransactionId, in place of Id.
        ''' </summary>
        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Exposed through IEnquiryDetail as AlternateTransactionId, paired with
        ''' ParentSourceTransactionTypeId as the alternate type.
        ''' </summary>
        Protected Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
        Public ReadOnly Property ParentSourceId() As Integer
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of Nullable(Of Enumerations.TransactionType)) = RegisterProperty(Of Nullable(Of Enumerations.TransactionType))(Function(c) c.ParentSourceTransactionTypeId)
        Public ReadOnly Property ParentSourceTransactionTypeId() As Nullable(Of Enumerations.TransactionType)
            Get
                Return GetProperty(_ParentSourceTransactionTypeIdProperty)
            End Get
        End Property

#End Region

#Region "Calculated Properties"

        ''' <summary>
        ''' True only for rows with no TransactionTypeId whose TransactionType label ends in
        ''' "Balance". Example: an untyped row labelled "Closing Balance" gives True. A typed row
        ''' gives False whatever its label. The EndsWith test is case-sensitive and does not trim
        ''' trailing spaces.
        ''' </summary>
        Public ReadOnly Property DisplayLineBolded() As Boolean
            Get
                Return Not Me.TransactionTypeId.HasValue AndAlso _
                        Me.TransactionType.EndsWith("Balance")
            End Get
        End Property

#End Region

#Region "IEnquiryDetail"

        ''' <summary>
        ''' Lines carry no line number, so interface consumers always get 0.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Nothing for balance rows, because TransactionTypeId is left unset when the column is
        ''' DBNull.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements Core.IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionTypeId
            End Get
        End Property

        ''' <summary>
        ''' The interface's transaction id is the source id of the row, not the TransactionId column
        ''' held in Id.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return Me.SourceId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As System.Nullable(Of Core.Enumerations.TransactionType) Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Me.ParentSourceTransactionTypeId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId() As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return Me.ParentSourceId
            End Get
        End Property

        ''' <summary>
        ''' No linked object is reported: ObjectId is 0 and ObjectType is None.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId() As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType() As Core.Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.None
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Source order and order line ids are always 0 here, even though the Order property holds
        ''' the row's OrderId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region "Constructors and Factory Methods"

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row. The CSLA child data portal matches the
        ''' two array elements to Child_Fetch's parameters, and that call reads the current row
        ''' without advancing the reader.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader, _
                                                   ByVal RunningTotal As Decimal) As TransactionLineInfo

            Return DataPortal.FetchChild(Of TransactionLineInfo)(New Object() {dr, RunningTotal})

        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, _
                                          ByVal RunningTotal As Decimal)
            Fetch(edr, RunningTotal)
        End Sub

        Private Overloads Sub Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, _
                                    ByVal RunningTotal As Decimal)

            With edr

                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))

                ' DBNull is tested before GetNullableEnum is called. When the column is DBNull,
                ' the property is simply not loaded and stays Nothing.
                If Not .IsDBNull("TransactionTypeId") Then
                    LoadProperty(_TransactionTypeIdProperty, .GetNullableEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
                End If

                LoadProperty(_TransactionTypeProperty, .GetString("TransactionType"))

                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' This check depends on TransactionTypeId having been loaded above, so the two
                ' blocks must keep this order. Untyped rows skip the amount columns and keep zero
                ' Debit and Credit.
                If Me.TransactionTypeId.HasValue Then
                    LoadProperty(_DebitProperty, .GetDecimal("ForeignDebit"))
                    LoadProperty(_CreditProperty, .GetDecimal("ForeignCredit"))
                End If

                LoadProperty(_RunningTotalProperty, RunningTotal)
                LoadProperty(_OrderProperty, .GetInteger("OrderId"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))

                If Not .IsDBNull("ParentSourceTransactionTypeId") Then
                    LoadProperty(_ParentSourceTransactionTypeIdProperty, .GetNullableEnum(Of Enumerations.TransactionType)("ParentSourceTransactionTypeId"))
                End If

            End With

        End Sub

#End Region


    End Class

End Namespace
