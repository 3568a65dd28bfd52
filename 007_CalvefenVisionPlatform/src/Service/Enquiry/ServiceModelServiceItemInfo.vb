' Read-only rows describing the service items attached to a service model, loaded from a stored
' procedure. The list's DataPortal_Fetch opens a platform connection and runs the procedure for
' the requested model. For each row the reader advances to, it hands the positioned reader to the
' child factory, which calls Child_Fetch to copy the columns into registered properties. Composite
' names such as ServiceItemName, ItemName, Customer and SortCode are not stored but rebuilt from
' their code and description pairs on every read. The list lifts its read-only flag for the fetch
' and sets it again once filled, and each item also presents itself through IEnquiryDetail with
' fixed transaction fields.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Commands
Imports Csla
Imports System.Data.SqlClient

Namespace Service.Enquiry

    ''' <summary>
    ''' Represents a service item that has been included on the service model
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceItemInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelServiceItemInfo)
        Implements IEnquiryDetail

#Region "Business Properties and Methods"

#Region "Properties"

        ''' <summary>
        ''' Registered shared metadata whose value is filled only by Child_Fetch through
        ''' LoadProperty from the ServiceItemId column; the same Id is what IEnquiryDetail.ObjectId
        ''' reports.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        ''' <summary>
        ''' Gets the unique identifier of the service item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the row's own ObjectType column, but IEnquiryDetail.ObjectType does not read it
        ''' and always returns ServiceItem instead.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = _
            RegisterProperty(Of ObjectType)(New PropertyInfo(Of ObjectType)("ObjectType"))
        ''' <summary>
        ''' Gets the object type that the service item represents
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ObjectType() As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the type name of the service item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ServiceItemTypeName() As String
            Get
                ' Derived on each read from the enum member's name passed through the
                ' ToFriendlyName extension; nothing is cached, so it always follows ObjectType.
                Return ObjectType.ToString.ToFriendlyName()
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("ServiceItemCode"))
        ''' <summary>
        ''' Gets the code (if any) of the service item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ServiceItemCode() As String
            Get
                Return GetProperty(_ServiceItemCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("ServiceItemDescription"))
        ''' <summary>
        ''' Gets the description (if any) of the service item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ServiceItemDescription() As String
            Get
                Return GetProperty(_ServiceItemDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the name (code and description) of the service item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ServiceItemName() As String
            Get
                ' Computed, not stored: the values loaded from the Code and Description columns
                ' are combined by CommonCommands.FormatCodeAndDescription each time this is read,
                ' and how the pair is joined is decided entirely by that formatter.
                Return CommonCommands.FormatCodeAndDescription(ServiceItemCode, ServiceItemDescription)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the underlying item type may be absent; Child_Fetch loads it from the
        ''' ItemType column with GetNullableEnum rather than GetEnum.
        ''' </summary>
        Protected Shared ReadOnly _ItemObjectTypeProperty As PropertyInfo(Of Nullable(Of ObjectType)) = _
            RegisterProperty(Of Nullable(Of ObjectType))(New PropertyInfo(Of Nullable(Of ObjectType))("ItemObjectType"))
        ''' <summary>
        ''' Gets the object type of the underlying item (if any)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemObjectType() As Nullable(Of ObjectType)
            Get
                Return GetProperty(_ItemObjectTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ItemTypeNameProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("ItemTypeName"))
        ''' <summary>
        ''' Gets the type name of the underlying item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemTypeName() As String
            Get
                ' When ItemObjectType holds no value, Nullable.ToString yields an empty string, so
                ' ToFriendlyName receives an empty string rather than an enum name; with a value
                ' such as ServiceItem it receives that member's name.
                Return ItemObjectType.ToString.ToFriendlyName()
            End Get
        End Property

        Protected Shared ReadOnly _ItemCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("ItemCode"))
        ''' <summary>
        ''' Gets the code (if any) of the underlying item 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemCode() As String
            Get
                Return GetProperty(_ItemCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ItemDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("ItemDescription"))
        ''' <summary>
        ''' Gets the description (if any) of the underlying item 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemDescription() As String
            Get
                Return GetProperty(_ItemDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the name (code and descriptrion if any) of the underlying item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ItemName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ItemCode, ItemDescription)
            End Get
        End Property

        Protected Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("CustomerCode"))
        ''' <summary>
        ''' Gets the code of the customer associated with the item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CustomerCode As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property


        Protected Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("CustomerName"))
        ''' <summary>
        ''' Gets the name of the customer associated with the item
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CustomerName As String
            Get
                Return GetProperty(_CustomerNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the customer of the item (i.e. code and name)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Customer As String
            Get
                Return CommonCommands.FormatCodeAndDescription(CustomerCode, CustomerName)
            End Get
        End Property


        ''' <summary>
        ''' Loaded as-is from the UniqueIdentifier column; this class neither builds nor checks it,
        ''' so its uniqueness rests on what the procedure returns.
        ''' </summary>
        Protected Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("UniqueIdentifier"))
        ''' <summary>
        ''' Gets the unique indentifier for this item (a combination of the object type and 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SortCodeCodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("SortCodeCode"))
        Public ReadOnly Property SortCodeCode() As String
            Get
                Return GetProperty(_SortCodeCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("SortCodeDescription"))
        Public ReadOnly Property SortCodeDescription() As String
            Get
                Return GetProperty(_SortCodeDescriptionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Same pattern as ServiceItemName: the sort code and its description, loaded from
        ''' SortCodeCode and SortCodeDescription, are combined on every read.
        ''' </summary>
        Public ReadOnly Property SortCode() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(SortCodeCode, SortCodeDescription)
            End Get
        End Property
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes"))
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ObjectId"))
#End Region

#Region " IEnquiryDetail implementation "
        ''' <summary>
        ''' The IEnquiryDetail members are Private, so they can be reached only through an
        ''' IEnquiryDetail reference; a service item carries no line, transaction, audit number or
        ''' source order, so these report zero, Nothing or an empty string.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Named ObjectType1 because the public ObjectType property already uses that name; the
        ''' interface always sees ServiceItem here, whatever the row's ObjectType column held.
        ''' </summary>
        Private ReadOnly Property ObjectType1 As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.ServiceItem
            End Get
        End Property

        ''' <summary>
        ''' Lets enquiry consumers reach the service item by returning its Id, which came from the
        ''' ServiceItemId column.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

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

#End Region


#End Region

#Region "Constructor"

        ''' <summary>
        ''' Protected, so instances come from GetObject through the data portal rather than from
        ''' direct construction.
        ''' </summary>
        Protected Sub New()
            ' This sub is protected so that it cannot be accidentally used outside of the object
        End Sub

#End Region

#Region "Child Factory"

        ''' <summary>
        ''' Child factory used by the list's fetch loop; dr must already be positioned on a row by
        ''' the caller's Read, because Child_Fetch reads the current row without advancing it.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ServiceModelServiceItemInfo
            ' FetchChild creates the object and passes the array's single element, the reader, to
            ' the matching Child_Fetch overload.
            Return DataPortal.FetchChild(Of ServiceModelServiceItemInfo)(New Object() {dr})
        End Function

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Copies one row into the registered properties with LoadProperty, which sets values
        ''' without the authorization and rule checks SetProperty would apply; column names differ
        ''' from property names in places, so ServiceItemId feeds Id, Code and Description feed the
        ''' service item pair, and ItemType feeds ItemObjectType.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_ObjectTypeProperty, edr.GetEnum(Of ObjectType)("ObjectType"))
            LoadProperty(_ServiceItemCodeProperty, edr.GetString("Code"))
            LoadProperty(_ServiceItemDescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ItemCodeProperty, edr.GetString("ItemCode"))
            LoadProperty(_ItemDescriptionProperty, edr.GetString("ItemDescription"))
            LoadProperty(_ItemObjectTypeProperty, edr.GetNullableEnum(Of ObjectType)("ItemType"))
            LoadProperty(_CustomerCodeProperty, edr.GetString("CustomerCode"))
            LoadProperty(_CustomerNameProperty, edr.GetString("CustomerName"))
            LoadProperty(_SortCodeCodeProperty, edr.GetString("SortCodeCode"))
            LoadProperty(_SortCodeDescriptionProperty, edr.GetString("SortCodeDescription"))
            LoadProperty(_UniqueIdentifierProperty, edr.GetString("UniqueIdentifier"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
        End Sub
#End Region


    End Class

    ''' <summary>
    ''' Contains a list of ServiceModelServiceItemInfo
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public NotInheritable Class ServiceModelServiceItemInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelServiceItemInfoList, ServiceModelServiceItemInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Private so lists come only from GetList, while the data portal can still build them when
        ''' fetching.
        ''' </summary>
        Private Sub New()
            ' force use of factory methods
        End Sub

#End Region


#Region " Factory Methods "

        ''' <summary>
        ''' Starts a root fetch: the data portal routes the criteria object to DataPortal_Fetch
        ''' below, which does the database work.
        ''' </summary>
        Friend Shared Function GetList(ServiceModelId As Integer, startDate As Date, endDate As Date) As ServiceModelServiceItemInfoList
            Return DataPortal.Fetch(Of ServiceModelServiceItemInfoList)(New ServiceModelTransactionViewCriteria(ServiceModelId, startDate, endDate))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fills the list from the [sv].[getServiceModelServiceItems] procedure, with
        ''' criteria.ServiceModelId as its one parameter; items are added in the order the rows come
        ''' back, and an empty result leaves an empty list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As ServiceModelTransactionViewCriteria)

            ' The list must be writable for Add to succeed, and list-changed events are switched
            ' off so bound consumers are not notified once per row while loading.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' The nested Using blocks dispose the reader, command and connection manager in
            ' reverse order, even when the read throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceModelServiceItems]"
                    cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ServiceModelId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row and returns False after the last one,
                        ' ending the loop; GetObject reads only the current row.
                        While edr.Read
                            Me.Add(ServiceModelServiceItemInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using

            ' Restored only after the reader has closed, so consumers see the finished list as
            ' read-only and receive change notifications again from here on.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class


End Namespace
