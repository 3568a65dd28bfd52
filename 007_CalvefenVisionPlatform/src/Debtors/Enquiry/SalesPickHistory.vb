' Builds a read-only sales pick history for one customer over a date range, for use in enquiry
' views. SalesPickHistory exposes a header list and a line list. Each list is fetched only when it
' is first read, using the history's Id, StartDate and EndDate, and is then cached until
' InvalidateData clears both. SalesPickLineInfoList calls a stored procedure and turns each
' returned row into a SalesPickLineInfo. SalesPickHeaderInfo is loaded from a single reader row
' through the child data portal. Through IEnquiryDetail, it presents itself to enquiry code as a
' sales pick transaction.
Imports System.Linq.Expressions

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry

    ''' <summary>
    ''' Holds one read-only sales pick header row. It can only be created through GetObject, which
    ''' loads it from the current row of a reader.
    ''' </summary>
    <Serializable()> _
    Public Class SalesPickHeaderInfo : Inherits CalvefenReadOnlyBase(Of SalesPickHeaderInfo) : Implements IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Overrides the base Id and is loaded from the "SalesPickId" column, so the pick's
        ''' database key is what identifies this object.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared _SalesPickNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesPickNumber)
        Public ReadOnly Property SalesPickNumber As String
            Get
                Return GetProperty(_SalesPickNumberProperty)
            End Get
        End Property

        Private Shared _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property


        Private Shared _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stores the raw value of the "SalesPickStatus" column.
        ''' </summary>
        Private Shared _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
        Public ReadOnly Property Status As String
            Get
                ' Callers never receive the stored status string directly, because the getter
                ' passes it through the ToFriendlyName extension every time it is read.
                Return GetProperty(_StatusProperty).ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Picker, Picked and Packed all hold user names, taken from the PickerUsername,
        ''' PickedUsername and PackedUsername columns. They are not flags or timestamps.
        ''' </summary>
        Private Shared _PickerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Picker)
        Public ReadOnly Property Picker As String
            Get
                Return GetProperty(_PickerProperty)
            End Get
        End Property

        Private Shared _PickedProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Picked)
        Public ReadOnly Property Picked As String
            Get
                Return GetProperty(_PickedProperty)
            End Get
        End Property

        Private Shared _PackedProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Packed)
        Public ReadOnly Property Packed As String
            Get
                Return GetProperty(_PackedProperty)
            End Get
        End Property

        Private Shared _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property


        Private Shared _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property


        ''' <summary>
        ''' Set from the "HasDocument" column. Nothing in this class checks it.
        ''' </summary>
        Private Shared _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Because the constructor is protected, instances come from the data portal and are not
        ''' built directly by other code.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reads whatever row edr is currently on. The caller must already have called Read and
        ''' must not move the reader until this returns. FetchChild marks the result as a child
        ''' object and runs Child_Fetch with edr.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SalesPickHeaderInfo
            Return DataPortal.FetchChild(Of SalesPickHeaderInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Maps columns by name, and several names differ from the property names: SalesPickId
        ''' becomes Id, SalesPickStatus becomes Status, and the three *Username columns become
        ''' Picker, Picked and Packed. Because LoadProperty is used, the values are set without
        ''' authorization checks or rules running.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("SalesPickId"))
            LoadProperty(_SalesPickNumberProperty, edr.GetString("SalesPickNumber"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_DeliveryDateProperty, edr.GetDateTime("DeliveryDate"))
            LoadProperty(_StatusProperty, edr.GetString("SalesPickStatus"))
            LoadProperty(_PickerProperty, edr.GetString("PickerUsername"))
            LoadProperty(_PickedProperty, edr.GetString("PickedUsername"))
            LoadProperty(_PackedProperty, edr.GetString("PackedUsername"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
        End Sub

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' Enquiry code identifies the transaction through this pair: TransactionId is the pick's
        ''' Id, and TransactionType is always SalesPick.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property TransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Core.Enumerations.TransactionType.SalesPick
            End Get
        End Property

        ''' <summary>
        ''' None of the members below apply to a pick header, so each returns Nothing. That becomes
        ''' 0 for the Integer members, an empty nullable for AlternateTransactionType, a null
        ''' reference for AuditNo, and the zero value of the ObjectType enum.
        ''' </summary>
        Private ReadOnly Property ObjectType As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' For example, LineNumber always reads as 0 on a header, so a header row carries no line
        ''' position.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Nothing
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

    End Class

    ''' <summary>
    ''' A read-only list of sales pick lines for one customer and date range, filled in a single
    ''' pass from a stored procedure.
    ''' </summary>
    <Serializable()> _
    Public Class SalesPickLineInfoList : Inherits CalvefenReadOnlyListBase(Of SalesPickLineInfoList, SalesPickLineInfo)

#Region " Constructor "
        Private Sub New()
        End Sub
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Note the argument order: the criteria constructor takes StartDate, EndDate, CustomerId,
        ''' not the order of this method's parameters. Swapping them would send the wrong values to
        ''' the procedure.
        ''' </summary>
        Friend Shared Function GetList(CustomerId As Integer, StartDate As Date, EndDate As Date) As SalesPickLineInfoList
            Return DataPortal.Fetch(Of SalesPickLineInfoList)(New CustomerTransactionViewCriteria(StartDate, EndDate, CustomerId))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The list is unlocked while rows are added and locked again at the end. ListChanged
        ''' events are turned off during the bulk add, so bound views are not notified once per row.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As CustomerTransactionViewCriteria)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Opens a connection of the Platform type. The Using blocks dispose the manager and
            ' the command when the fetch finishes.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerSalesPickHistoryLines]"

                    ' The three criteria values are passed through as given. The dates are not
                    ' adjusted here, so any time parts go to the procedure unchanged.
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.CustomerId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        ' Each row read produces one SalesPickLineInfo. If the procedure returns
                        ' no rows, the list is left empty rather than Nothing.
                        While edr.Read
                            Me.Add(SalesPickLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using

            ' Restores the locked state and re-enables events. Without this, callers could change
            ' the list and it would never raise change notifications.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Combines the header and line lists for the customer and date range that the
    ''' SalesTransactionHistory base holds.
    ''' </summary>
    <Serializable()> _
    Public Class SalesPickHistory : Inherits SalesTransactionHistory(Of SalesPickHistory)

#Region " Properties "

        ''' <summary>
        ''' Registered under an explicit owner type and the name "HeaderList". Its value starts as
        ''' Nothing, which the getter treats as "not loaded yet".
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of SalesPickHeaderInfoList) = RegisterProperty(GetType(SalesPickHistory), New PropertyInfo(Of SalesPickHeaderInfoList)("HeaderList"))
        Public ReadOnly Property HeaderList() As SalesPickHeaderInfoList
            Get
                ' ReadProperty checks the cached value without an authorization check, and
                ' GetProperty then returns it with normal read rules applied. For example, the
                ' first read runs GetList with the current Id, StartDate and EndDate. Later reads
                ' return that same list even if the dates have changed since, until InvalidateData
                ' is called.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, SalesPickHeaderInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property


        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesPickLineInfoList) = RegisterProperty(GetType(SalesPickHistory), New PropertyInfo(Of SalesPickLineInfoList)("LineList"))
        Public ReadOnly Property LineList() As SalesPickLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' Loads the lines lazily in the same way as the headers, using the same Id and
                    ' date range, so the two lists match as long as both are loaded before the
                    ' range changes.
                    LoadProperty(_LineListProperty, SalesPickLineInfoList.GetList(Me.Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Sets both lists back to Nothing without fetching anything. The next read of HeaderList
        ''' or LineList then runs a new fetch with the Id and dates current at that point.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class
End Namespace
