' Presents a job's retention history for enquiry screens. RetentionHistory holds only a job id and
' builds its RetentionLineInfoList on the first read of LineList, which runs the
' [jc].[getRetentionHistory] stored procedure for that id. The list turns each result row into a
' read-only RetentionLineInfo by child fetch. InvalidateData drops the cached list so that the
' next LineList read queries again. Each line also implements IEnquiryDetail, pointing enquiry
' drill-down at the customer as the object and at the source invoice as the transaction.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.ExtensionMethods.DateExtensions
Imports Calvefen.Vision.Platform.Core.Helpers
Imports Calvefen.Vision.Platform.Enquiry


Namespace JobCosting.Enquiry

''' <summary>
''' This class is used to present job retention data to the Job enquiry.
''' </summary>
<Serializable>
Public Class RetentionHistory
    Inherits CalvefenBusinessBase(Of RetentionHistory)
    Implements IInvalidateViewData

#Region " Properties and Methods "

    ''' <summary>
    ''' Holds the value from the fetch criteria, and LineList passes it to
    ''' RetentionLineInfoList.GetList as the job id, so it must be loaded before LineList is first
    ''' read.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

#Region " Child List: RetentionLineInfoList "

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of RetentionLineInfoList) = RegisterProperty(Of RetentionLineInfoList)(Function(c) c.LineList)

    ''' <summary>
    ''' Gets the RetentionLineInfoList child list.
    ''' </summary>
    Public ReadOnly Property LineList() As RetentionLineInfoList
        Get
            ' Loads lazily: while the backing field is Nothing, whether never loaded or cleared by
            ' InvalidateData, the list is fetched for Me.Id. Later reads return the cached list
            ' without touching the database until it is cleared again.
            If (ReadProperty(_LineListProperty) Is Nothing) Then LoadProperty(_LineListProperty, RetentionLineInfoList.GetList(Me.Id))
            Return GetProperty(_LineListProperty)
        End Get
    End Property

#End Region

#End Region

#Region " Constructors "

    Private Sub New()
        ' Allow access through factory only.
    End Sub

#End Region

#Region " From CSLA: Shared Make; Shared Get; DataPortal and Child_Fetch "

    ''' <summary>
    ''' Fetches nothing from the database; it only records the id from the criteria and leaves the
    ''' line list to be loaded on demand by LineList.
    ''' </summary>
    Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RetentionHistory, Integer))
        ' Call Child Read Functions
        LoadProperty(_IdProperty, criteria.Value)

        ' Clears any line list already held, so the first LineList read after this fetch queries
        ' for the id just loaded.
        InvalidateData()
    End Sub

#End Region

    ''' <summary>
    ''' Lets callers force a refresh through IInvalidateViewData; setting the backing field to
    ''' Nothing is what makes the LineList getter's Nothing test true and trigger a new fetch.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
        LoadProperty(_LineListProperty, Nothing)
    End Sub

End Class

''' <summary>
''' One read-only retention row for a job, combining the retention itself (amount, due date,
''' invoiced flag, creator) with its sales invoice, its customer and the source transaction it came
''' from; instances are created only through GetObject from a data reader.
''' </summary>
<Serializable()>
Public Class RetentionLineInfo
    Inherits CalvefenReadOnlyBase(Of RetentionLineInfo)
    Implements IEnquiryDetail

#Region " Properties and Methods "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Protected Shared ReadOnly _RetentionAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionAmount)
    Public ReadOnly Property RetentionAmount() As Decimal
        Get
            Return GetProperty(_RetentionAmountProperty)
        End Get
    End Property

    Protected Shared ReadOnly _RetentionDueOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.RetentionDueOn)
    Public ReadOnly Property RetentionDueOn() As Date
        Get
            Return GetProperty(_RetentionDueOnProperty)
        End Get
    End Property

    Private Shared ReadOnly _RetentionInvoicedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RetentionInvoiced)
    Public ReadOnly Property RetentionInvoiced() As Boolean
        Get
            Return GetProperty(_RetentionInvoicedProperty)
        End Get
    End Property

    Private Shared ReadOnly _RetentionCreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RetentionCreatedBy)
    Public ReadOnly Property RetentionCreatedBy() As String
        Get
            Return GetProperty(_RetentionCreatedByProperty)
        End Get
    End Property

    Protected Shared ReadOnly _RetentionCreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.RetentionCreatedOn)
    Public ReadOnly Property RetentionCreatedOn() As Date
        Get
            Return GetProperty(_RetentionCreatedOnProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SalesInvoiceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesInvoiceId)
    Public ReadOnly Property SalesInvoiceId() As Integer
        Get
            Return GetProperty(_SalesInvoiceIdProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SalesInvoiceTransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.SalesInvoiceTransactionDate)
    Public ReadOnly Property SalesInvoiceTransactionDate() As Date
        Get
            Return GetProperty(_SalesInvoiceTransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _SalesInvoiceNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesInvoiceNumber)
    Public ReadOnly Property SalesInvoiceNumber() As String
        Get
            Return GetProperty(_SalesInvoiceNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _SalesInvoiceReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesInvoiceReference)
    Public ReadOnly Property SalesInvoiceReference() As String
        Get
            Return GetProperty(_SalesInvoiceReferenceProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SalesInvoiceTotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SalesInvoiceTotal)
    Public ReadOnly Property SalesInvoiceTotal() As Decimal
        Get
            Return GetProperty(_SalesInvoiceTotalProperty)
        End Get
    End Property

    Protected Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
    Public ReadOnly Property CustomerId() As Integer
        Get
            Return GetProperty(_CustomerIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
    Public ReadOnly Property CustomerCode() As String
        Get
            Return GetProperty(_CustomerCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)
    Public ReadOnly Property CustomerName() As String
        Get
            Return GetProperty(_CustomerNameProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SourceTransactionTypeProperty As PropertyInfo(Of Core.Enumerations.TransactionType) = RegisterProperty(Of Core.Enumerations.TransactionType)(Function(c) c.SourceTransactionType)
    Public ReadOnly Property SourceTransactionType() As Core.Enumerations.TransactionType
        Get
            Return GetProperty(_SourceTransactionTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Derived on each read from SourceTransactionType: the enum member's name is passed through
    ''' ToFriendlyName for display; a value with no named enum member would give its number as text
    ''' instead.
    ''' </summary>
    Public ReadOnly Property SourceTransactionTypeDescription() As String
        Get
            Return SourceTransactionType.ToString().ToFriendlyName()
        End Get
    End Property

    Protected Shared ReadOnly _SourceInvoiceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceInvoiceId)
    Public ReadOnly Property SourceInvoiceId() As Integer
        Get
            Return GetProperty(_SourceInvoiceIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _SourceInvoiceNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceInvoiceNumber)
    Public ReadOnly Property SourceInvoiceNumber() As String
        Get
            Return GetProperty(_SourceInvoiceNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _SourceReferenceNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceReferenceNumber)
    Public ReadOnly Property SourceReferenceNumber() As String
        Get
            Return GetProperty(_SourceReferenceNumberProperty)
        End Get
    End Property

    Protected Shared ReadOnly _SourceTransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.SourceTransactionDate)
    Public ReadOnly Property SourceTransactionDate() As Date
        Get
            Return GetProperty(_SourceTransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _SourceAuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceAuditNo)
    Public ReadOnly Property SourceAuditNo() As String
        Get
            Return GetProperty(_SourceAuditNoProperty)
        End Get
    End Property

    ''' <summary>
    ''' ObjectId is private and reachable only through IEnquiryDetail; it returns CustomerId, which
    ''' together with ObjectType Customer below makes the enquiry treat the customer as the object
    ''' of this row.
    ''' </summary>
    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
    Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
        Get
            Return CustomerId
        End Get
    End Property

    Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(c) c.ObjectType)
    Private ReadOnly Property ObjectType() As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
        Get
            Return Core.Enumerations.ObjectType.Customer
        End Get
    End Property

    ''' <summary>
    ''' A retention row has no line number, alternate transaction or source order, so these
    ''' IEnquiryDetail members return fixed 0 or Nothing values.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Widens the loaded source transaction type to the nullable interface type; after a fetch this
    ''' always has a value, unlike AlternateTransactionType, which is always Nothing.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_TransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
        Get
            Return GetProperty(_SourceTransactionTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Pairs with TransactionType above: the transaction id is the source invoice, not the
    ''' retention's SalesInvoiceId, so drill-down opens the document the retention came from.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
        Get
            Return SourceInvoiceId
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
        Get
            Return SourceAuditNo
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
        Get
            Return 0
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
        ' Allow access through factory only.
    End Sub

#End Region

#Region " From CSLA: Shared Make; Shared Get; DataPortal and Child_Fetch "

    ''' <summary>
    ''' Called by RetentionLineInfoList once per row while the reader is positioned on it;
    ''' FetchChild creates the object and runs Child_Fetch with the same reader, so this must not
    ''' advance the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As RetentionLineInfo
        Return DataPortal.FetchChild(Of RetentionLineInfo)(dr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        Fetch(edr)

    End Sub

    ''' <summary>
    ''' Reads the current row by column name, so each name here must match a column returned by
    ''' [jc].[getRetentionHistory]. Note the plain names: TransactionDate and Reference belong to
    ''' the sales invoice, and Code and Name to the customer.
    ''' </summary>
    Private Sub Fetch(edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("RetentionId"))
            LoadProperty(_RetentionAmountProperty, .GetDecimal("Amount"))
            LoadProperty(_RetentionDueOnProperty, .GetDateTime("DueOn"))
            LoadProperty(_RetentionInvoicedProperty, .GetBoolean("RetentionInvoiced"))
            LoadProperty(_RetentionCreatedByProperty, .GetString("CreatedBy"))
            LoadProperty(_RetentionCreatedOnProperty, .GetDateTime("CreatedOn"))
            LoadProperty(_SalesInvoiceIdProperty, .GetInteger("SalesInvoiceId"))
            LoadProperty(_SalesInvoiceTransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadProperty(_SalesInvoiceNumberProperty, .GetString("SalesInvoiceNumber"))
            LoadProperty(_SalesInvoiceReferenceProperty, .GetString("Reference"))
            LoadProperty(_SalesInvoiceTotalProperty, .GetDecimal("Total"))
            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
            LoadProperty(_CustomerCodeProperty, .GetString("Code"))
            LoadProperty(_CustomerNameProperty, .GetString("Name"))
            ' The column holds an integer id; LoadPropertyConvert converts it to the
            ' TransactionType enum when storing it in the property.
            LoadPropertyConvert(_SourceTransactionTypeProperty, .GetInteger("TransactionTypeId"))
            LoadProperty(_SourceInvoiceIdProperty, .GetInteger("SourceInvoiceId"))
            LoadProperty(_SourceInvoiceNumberProperty, .GetString("SourceInvoiceNumber"))
            LoadProperty(_SourceReferenceNumberProperty, .GetString("SourceReferenceNumber"))
            LoadProperty(_SourceTransactionDateProperty, .GetDateTime("SourceTransactionDate"))
            LoadProperty(_SourceAuditNoProperty, .GetString("SourceAuditNo"))
        End With
    End Sub

#End Region

End Class

''' <summary>
''' Read-only collection of RetentionLineInfo rows for one job, built only through GetList and
''' locked once loading finishes.
''' </summary>
<Serializable()>
Public Class RetentionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of RetentionLineInfoList, RetentionLineInfo)

#Region " Constructors "

    Private Sub New()
        ' Allow access through factory only.
    End Sub

#End Region

#Region " From CSLA: Shared GetList; DataPortal and Child_Fetch "

    ''' <summary>
    ''' Wraps the job id in a SingleCriteria typed on RetentionLineInfo; the data portal matches
    ''' this criteria type to the DataPortal_Fetch overload below.
    ''' </summary>
    Friend Shared Function GetList(ByVal JobId As Integer) As RetentionLineInfoList
        Return DataPortal.Fetch(Of RetentionLineInfoList)(New SingleCriteria(Of RetentionLineInfo, Integer)(JobId))
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RetentionLineInfo, Integer))

        ' The list must be writable for Add to work during loading, and ListChanged events are
        ' suppressed so bound views are not notified once per row.
        IsReadOnly = False
        RaiseListChangedEvents = False

        ' Opens the Platform connection through the company connection manager; the nested Using
        ' blocks dispose the reader, the command and the connection in reverse order.
        Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                ' Uses the extended timeout rather than the default, since the procedure may run
                ' longer than an ordinary command.
                cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut
                cmd.CommandText = "[jc].[getRetentionHistory]"

                ' The criteria value is the job id that RetentionHistory passed to GetList.
                cmd.Parameters.AddWithValue("@JobId", criteria.Value)

                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                    ' Each row becomes one child in the order the procedure returns; a job with no
                    ' retention rows yields an empty list, not Nothing.
                    While edr.Read

                        Add(RetentionLineInfo.GetObject(edr))

                    End While

                End Using

            End Using

        End Using

        ' Restores the read-only state and event raising that were switched off before loading, so
        ' callers cannot add to or remove from the finished list.
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
