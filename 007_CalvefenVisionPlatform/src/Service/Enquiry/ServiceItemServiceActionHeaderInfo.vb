' Provides a read-only list of service action headers for one service item within a date range,
' each exposed both as typed properties and through IEnquiryDetail.
' ServiceItemServiceActionHeaderInfoList.GetList passes a ServiceItemTransactionViewCriteria
' through the CSLA data portal. Its DataPortal_Fetch runs
' [sv].[getServiceItemServiceActionHeaderHistory] and builds one
' ServiceItemServiceActionHeaderInfo per row through GetObject and Child_Fetch. Header values are
' loaded once from the reader and only read afterwards. TransactionTypeName, ServiceItemName and
' ServiceRequestName are recomputed on each access from the loaded values.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Security.Helpers
Imports Calvefen.Vision.Platform.Service.Enquiry

Namespace Service.Enquiry

    ''' <summary>
    ''' Read-only snapshot of one service action header row. Properties are filled only by
    ''' Child_Fetch through LoadProperty, so none has a setter and no business rules run when they
    ''' are set.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceItemServiceActionHeaderInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemServiceActionHeaderInfo)
        Implements IEnquiryDetail


#Region "Core"

#Region "Declarations"

#Region "Id"

        ''' <summary>
        ''' Holds the ServiceActionId column; it is also the value that IEnquiryDetail.TransactionId
        ''' returns.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region "Type"

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The getter below does not read this property; it formats the TransactionType enum
        ''' member's name with ToFriendlyName on every call.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeName)
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

#End Region

#Region "Number"

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

#End Region

#Region "Date"

        ''' <summary>
        ''' Loaded with GetDateTime, not a nullable getter, so unlike the saved transaction line's
        ''' date this is a plain DateTime.
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

#End Region


#Region "ServiceItemInformation"


        Protected Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
        Public ReadOnly Property ServiceItemId() As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The code and description properties are declared together because ServiceItemName joins
        ''' them with CommonCommands.FormatCodeAndDescription.
        ''' </summary>
        Protected Shared ReadOnly _ServiceItemCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemCode)

        Protected Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemDescription)
        Public ReadOnly Property ServiceItemCode() As String
            Get
                Return GetProperty(_ServiceItemCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceItemDescription() As String
            Get
                Return GetProperty(_ServiceItemDescriptionProperty)
            End Get
        End Property


        Protected Shared ReadOnly _ServiceRequestIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceRequestId)
        Public ReadOnly Property ServiceRequestId() As Integer
            Get
                Return GetProperty(_ServiceRequestIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)
        Public ReadOnly Property ServiceRequestNumber() As String
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceRequestDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestDescription)
        ''' <summary>
        ''' Although it sits among the service request members, this combines the service item code
        ''' and description, not the request's.
        ''' </summary>
        Public ReadOnly Property ServiceItemName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ServiceItemCode, ServiceItemDescription)
            End Get
        End Property

        Public ReadOnly Property ServiceRequestDescription() As String
            Get
                Return GetProperty(_ServiceRequestDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same formatting as ServiceItemName, applied to the request number and to the
        ''' description loaded from the Description column.
        ''' </summary>
        Public ReadOnly Property ServiceRequestName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ServiceRequestNumber, ServiceRequestDescription)
            End Get
        End Property

#End Region

#Region "Reference"

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

#End Region

#Region "Notes"

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

#End Region


#Region "Audit"

        ''' <summary>
        ''' Besides the type and the id, AuditNo is the only loaded value that the IEnquiryDetail
        ''' members pass through; the others return constants.
        ''' </summary>
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

#End Region


#Region "Info"

#Region "Created By"

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

#End Region

#Region "Created On"

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

#End Region

#Region "Last Modified By"

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

#End Region

#Region "Last Modified On"

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

#End Region

#Region "Has Document"

        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region "Object Id"

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer)

#End Region

#End Region

#End Region

#Region "IEnquiryDetail"

        ''' <summary>
        ''' A header has no line, so returning Nothing here yields the Integer default of 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailLineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Widened to the nullable TransactionType the interface expects; a header always supplies
        ''' a value.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailTransactionType() As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailTransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Headers are not linked to a source order, so both source order members report 0; unlike
        ''' the other interface members, these two are public.
        ''' </summary>
        Public ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction is reported: the type is an empty nullable, and the id,
        ''' returned as Nothing, is 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailAlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailAlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reports ObjectType.None and an object id of 0, so no related object is exposed through
        ''' the interface.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.None
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailAuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Protected so that instances come from GetObject through the data portal rather than
        ''' direct construction.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Used by the list's fetch loop; DataPortal.FetchChild creates the instance and calls
        ''' Child_Fetch with the same reader, which must already be positioned on the row to load.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceItemServiceActionHeaderInfo

            Return DataPortal.FetchChild(Of ServiceItemServiceActionHeaderInfo)(edr)

        End Function

        ''' <summary>
        ''' Maps the current row's columns onto the properties. Several column names differ from
        ''' property names: ServiceActionId feeds Id, ServiceActionNumber feeds TransactionNumber,
        ''' and Description feeds ServiceRequestDescription. A column renamed in the stored
        ''' procedure must therefore be changed here too.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionId"))
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("ServiceActionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))

            LoadProperty(_ServiceRequestIdProperty, edr.GetInteger("ServiceRequestId"))
            LoadProperty(_ServiceRequestNumberProperty, edr.GetString("ServiceRequestNumber"))
            LoadProperty(_ServiceRequestDescriptionProperty, edr.GetString("Description"))

            LoadProperty(_ServiceItemIdProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_ServiceItemCodeProperty, edr.GetString("ServiceItemCode"))

            LoadProperty(_ServiceItemDescriptionProperty, edr.GetString("ServiceItemDescription"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))

            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of service action headers; the private constructor leaves GetList as
    ''' the only way to obtain one.
    ''' </summary>
    <Serializable()>
    Public Class ServiceItemServiceActionHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemServiceActionHeaderInfoList, ServiceItemServiceActionHeaderInfo)


#Region "Core"

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

        ''' <summary>
        ''' The dates are packaged with the service item id in a ServiceItemTransactionViewCriteria;
        ''' the data portal routes that criteria type to the DataPortal_Fetch overload below.
        ''' </summary>
        Friend Shared Function GetList(ServiceItemId As Integer, StartDate As Date, EndDate As Date) As ServiceItemServiceActionHeaderInfoList

            Return DataPortal.Fetch(Of ServiceItemServiceActionHeaderInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, StartDate, EndDate))

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Follows the same loading pattern as the saved transaction line list against a different
        ''' stored procedure: unlock and mute notifications, add one header per reader row, then
        ''' lock and re-enable.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ServiceItemTransactionViewCriteria)

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cn As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm As SqlCommand = cn.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[sv].[getServiceItemServiceActionHeaderHistory]"
                    ' The id and both dates go to the procedure unchanged, so the date range is
                    ' applied there.
                    cm.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' The reader is disposed before the command and the connection, and each Read
                    ' moves to the row that GetObject then loads.
                    Using edr As New ExtendedSafeDataReader(cm.ExecuteReader())
                        While edr.Read()
                            Add(ServiceItemServiceActionHeaderInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            ' Re-locks the list so callers cannot add or remove items, and turns list change
            ' events back on after the bulk load.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
