' Loads the candidate rows for a service invoice run wizard and lets the user tick which rows to
' include. ServiceInvoiceRunWizardInfoList.GetList passes the run date, the include flags and each
' filter through the child data portal to Child_Fetch. Child_Fetch runs the
' [sv].[getServiceInvoiceRun] stored procedure and builds one ServiceInvoiceRunWizardInfo per
' returned row. Each row copies its columns into plain fields that are read-only from outside. The
' only editable member is Include, a CSLA managed property that starts as True, so edits to it are
' tracked by the framework. While a row loads, it also fetches the row's customer details to
' decide which customer id the row exposes.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Constants
Imports Calvefen.Vision.Platform.Core.Utility
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Discount
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Transaction

#Region "Service Invoice Run Children"
    ''' <summary>
    '''     Service invoice run wizard item
    ''' </summary>
    <Serializable()>
    Public Class ServiceInvoiceRunWizardInfo
        Inherits CalvefenBusinessBase(Of ServiceInvoiceRunWizardInfo)


        ''' <summary>
        ''' Id is overridden to return the value read from the SourceId column, the same column that
        ''' also fills SourceID, so the two always match.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property ServiceItemId As Integer
            Get
                Return _ServiceItemId
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerId As Integer
            Get
                Return _InvoiceCustomerId
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerCode As String
            Get
                Return _InvoiceCustomerCode
            End Get
        End Property

        Public ReadOnly Property InvoiceCustomerName As String
            Get
                Return _InvoiceCustomerName
            End Get
        End Property

        ''' <summary>
        ''' Chosen in Child_Fetch from either the row's customer or its invoice customer, depending
        ''' on the customer's head office. It is not read straight from a column.
        ''' </summary>
        Public ReadOnly Property CustomerId As Integer
            Get
                Return _CustomerId
            End Get
        End Property

        ''' <summary>Holds the customer group code</summary>
        Public ReadOnly Property GroupCode As String
            Get
                Return _GroupCode
            End Get
        End Property

        ''' <summary>Holds the customer group description</summary>
        Public ReadOnly Property GroupDescription As String
            Get
                Return _GroupDescription
            End Get
        End Property

        ''' <summary>Holds the customer industry</summary>
        Public ReadOnly Property Industry As String
            Get
                Return _Industry
            End Get
        End Property

        ''' <summary>Holds the customer territory</summary>
        Public ReadOnly Property Territory As String
            Get
                Return _Territory
            End Get
        End Property

        ''' <summary>Holds the customer sort code code</summary>
        Public ReadOnly Property SortCode As String
            Get
                Return _SortCode
            End Get
        End Property

        ''' <summary>Holds the customer sort code description</summary>
        Public ReadOnly Property SortCodeDescription As String
            Get
                Return _SortCodeDescription
            End Get
        End Property


        ''' <summary>Holds the service item code generally all service items will belong to a particular service group or item type</summary>
        Public ReadOnly Property ServiceItemCode As String
            Get
                Return _ServiceItemCode
            End Get
        End Property

        ''' <summary>Holds the service item description</summary>
        Public ReadOnly Property ServiceItemDescription As String
            Get
                Return _ServiceItemDescription
            End Get
        End Property

        ''' <summary>Holds the charge Description</summary>
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>Holds Service due date</summary>
        Public ReadOnly Property DueDate As DateTime?
            Get
                Return _DueDate
            End Get
        End Property

        ''' <summary>Holds cetermined charge amount</summary>
        Public ReadOnly Property ActualCharge As Decimal
            Get
                Return _ActualCharge
            End Get
        End Property

        ''' <summary>Holds the transaction Number</summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                Return _TransactionNumber
            End Get
        End Property

        ''' <summary>Holds the transaction SourceID</summary>
        Public ReadOnly Property SourceID As Integer
            Get
                Return _SourceID
            End Get
        End Property

        ''' <summary>Indicates if service run line is a manual or service item transaction Line</summary>
        Public ReadOnly Property ServiceInvoiceRunLineType() As SalesLineType
            Get
                Return _ServiceInvoiceRunLineType
            End Get
        End Property

        ''' <summary>Holds the reques type code</summary>
        Public ReadOnly Property RequestTypeCode As String
            Get
                Return _RequestTypeCode
            End Get
        End Property

        ''' <summary>Holds the reques type description</summary>
        Public ReadOnly Property RequestTypeDescription As String
            Get
                Return _RequestTypeDescription
            End Get
        End Property

        ''' <summary>Holds the department code</summary>
        Public ReadOnly Property DepartmentCode As String
            Get
                Return _DepartmentCode
            End Get
        End Property

        ''' <summary>Holds the department description</summary>
        Public ReadOnly Property DepartmentDescription As String
            Get
                Return _DepartmentDescription
            End Get
        End Property

        ''' <summary>Holds the area code</summary>
        Public ReadOnly Property AreaCode As String
            Get
                Return _AreaCode
            End Get
        End Property

        ''' <summary>Holds the area description</summary>
        Public ReadOnly Property AreaDescription As String
            Get
                Return _AreaDescription
            End Get
        End Property

        ''' <summary>Holds the priority code</summary>
        Public ReadOnly Property PriorityCode As String
            Get
                Return _PriorityCode
            End Get
        End Property

        ''' <summary>Holds the priority description</summary>
        Public ReadOnly Property PriorityDescription As String
            Get
                Return _PriorityDescription
            End Get
        End Property

        ''' <summary>Holds the status code</summary>
        Public ReadOnly Property StatusCode As String
            Get
                Return _StatusCode
            End Get
        End Property

        ''' <summary>Holds the status description</summary>
        Public ReadOnly Property StatusDescription As String
            Get
                Return _StatusDescription
            End Get
        End Property

        ''' <summary>Service run line type friendly name</summary>
        Public ReadOnly Property LineType As String
            Get
                ' Converts the enum value's name to a display label with the ToFriendlyName
                ' extension. It is recomputed on every read, so it always follows
                ' ServiceInvoiceRunLineType.
                Return ServiceInvoiceRunLineType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Include is the only property that goes through CSLA's GetProperty/SetProperty. Changing
        ''' it therefore raises property-change notifications and marks the object dirty, while the
        ''' fetched fields cannot change after loading.
        ''' </summary>
        Public Property Include As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

#Region " Property Backing Fields "
        ''' <summary>
        ''' These plain fields are filled once in Child_Fetch and have no setters. They bypass
        ''' CSLA's field manager, so they are not part of its dirty tracking.
        ''' </summary>
        Private _Id As Integer
        Private _ServiceItemId As Integer
        Private _InvoiceCustomerId As Integer
        Private _InvoiceCustomerCode As String
        Private _InvoiceCustomerName As String
        Private _CustomerId As Integer
        Private _GroupCode As String
        Private _GroupDescription As String
        Private _Industry As String
        Private _Territory As String
        Private _SortCode As String
        Private _SortCodeDescription As String
        Private _ServiceItemCode As String
        Private _ServiceItemDescription As String
        Private _Description As String
        Private _DueDate As DateTime?
        Private _ActualCharge As Decimal
        Private _TransactionNumber As String
        Private _SourceID As Integer
        Private _ServiceInvoiceRunLineType As SalesLineType
        Private _RequestTypeCode As String
        Private _RequestTypeDescription As String
        Private _DepartmentCode As String
        Private _DepartmentDescription As String
        Private _AreaCode As String
        Private _AreaDescription As String
        Private _PriorityCode As String
        Private _PriorityDescription As String
        Private _StatusCode As String
        Private _StatusDescription As String
        ''' <summary>
        ''' Registered through a lambda on the Include property so that CSLA can key the managed
        ''' value by that property's name.
        ''' </summary>
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
#End Region

        ''' <summary>
        ''' Private so that instances are created only through the data portal via GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceInvoiceRunWizardInfo
            ' The data portal calls Child_Fetch with the current reader row, which is why the
            ' reader must already be positioned on a row.
            Return DataPortal.FetchChild(Of ServiceInvoiceRunWizardInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' Column names do not always match the field names. For example, industry and
            ' territory come from their description columns, and SortCode comes from SortCodeCode.
            _Id = edr.GetInteger("SourceId")
            _ServiceItemId = edr.GetInteger("ServiceItemId")
            _InvoiceCustomerId = edr.GetInteger("InvoiceCustomerId")
            _InvoiceCustomerCode = edr.GetString("InvoiceCustomerCode")
            _InvoiceCustomerName = edr.GetString("InvoiceCustomerName")
            _GroupCode = edr.GetString("GroupCode")
            _GroupDescription = edr.GetString("GroupDescription")
            _Industry = edr.GetString("IndustryDescription")
            _Territory = edr.GetString("TerritoryDescription")
            _SortCode = edr.GetString("SortCodeCode")
            _SortCodeDescription = edr.GetString("SortCodeDescription")
            _ServiceItemCode = edr.GetString("ServiceItemCode")
            _ServiceItemDescription = edr.GetString("ServiceItemDescription")
            _ServiceInvoiceRunLineType = edr.GetEnum(Of SalesLineType)("SalesLineType")
            _Description = edr.GetString("Description")
            _DueDate = edr.GetNullableDateTime("DueDate")
            _ActualCharge = edr.GetDecimal("ActualCharge")
            _SourceID = edr.GetInteger("SourceId")
            _TransactionNumber = edr.GetString("TransactionNumber")
            _RequestTypeCode = edr.GetString("RequestTypeCode")
            _RequestTypeDescription = edr.GetString("RequestTypeDescription")
            _PriorityCode = edr.GetString("PriorityCode")
            _PriorityDescription = edr.GetString("PriorityDescription")
            _DepartmentCode = edr.GetString("DepartmentCode")
            _DepartmentDescription = edr.GetString("DepartmentDescription")
            _AreaCode = edr.GetString("AreaCode")
            _AreaDescription = edr.GetString("AreaDescription")
            _StatusCode = edr.GetString("StatusCode")
            _StatusDescription = edr.GetString("StatusDescription")

            ' LoadProperty sets the initial value without marking the object dirty, so every
            ' freshly loaded row starts included and unchanged.
            LoadProperty(_IncludeProperty, True)

            ' One customer detail fetch happens for every row read. Its result decides the exposed
            ' customer id, using the invoice customer id loaded earlier in this method.
            Dim CustomerId As Integer = edr.GetInteger("CustomerId")
            Dim Customer As CustomerDetailInfo = CustomerDetailInfo.GetObject(CustomerId)
            ' For example, with CustomerId 42 and InvoiceCustomerId 10, a customer whose
            ' HeadOffice is 10 keeps 42. If HeadOffice were 7, the row would expose 10, the
            ' invoice customer.
            _CustomerId = If(
                Customer.HeadOffice = InvoiceCustomerId,
                CustomerId,
                InvoiceCustomerId)
        End Sub
    End Class

    <Serializable()>
    Public Class ServiceInvoiceRunWizardInfoList
        Inherits CalvefenBusinessListBase(Of ServiceInvoiceRunWizardInfoList, ServiceInvoiceRunWizardInfo)

        ''' <summary>
        ''' Private so that lists are built only through GetList and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        '''     Gets the wizard item list
        ''' </summary>
        ''' <param name="transactionDate">transaction date</param>
        ''' <param name="IncludeMeters">Indicates is service item meter readings are included or not</param>
        ''' <param name="IncludeServiceRequests">indicates if linked service requests are included or not</param>
        ''' <param name="customers">target customers</param>
        ''' <param name="groups">target groups</param>
        ''' <param name="sortCodes">target sort codes</param>
        ''' <param name="industries">target industries</param>
        ''' <param name="territories">target territories</param>
        ''' <returns>wizard item list</returns>
        Public Shared Function GetList(transactionDate As Date, IncludeMeters As Boolean, IncludeServiceRequests As Boolean, serviceItems As String, customers As String, groups As String, sortCodes As String, industries As String, territories As String, requestTypes As String, departments As String, areas As String, priorities As String, statuses As String) As ServiceInvoiceRunWizardInfoList
            ' Every argument is forwarded unchanged, in the same order, to the child data portal.
            ' The portal resolves the Child_Fetch overload with the matching parameter list.
            Return DataPortal.
                FetchChild(Of ServiceInvoiceRunWizardInfoList)(transactionDate, IncludeMeters, IncludeServiceRequests, serviceItems, customers, groups, sortCodes, industries, territories, requestTypes, departments, areas, priorities, statuses)
        End Function

        ''' <summary>
        '''     Gets the wizard item list
        ''' </summary>
        ''' <param name="transactionDate">Transaction Date</param>
        ''' <param name="IncludeMeters">Indicates is service item meter readings are included or not</param>
        ''' <param name="IncludeServiceRequests">Indicates if linked service request lines are included ot not</param>
        ''' <param name="customers">target customers</param>
        ''' <param name="groups">target groups</param>
        ''' <param name="sortCodes">target sort codes</param>
        ''' <param name="industries">target industries</param>
        ''' <param name="territories">target territories</param>
        Private Sub Child_Fetch(transactionDate As DateTime, IncludeMeters As Boolean, IncludeServiceRequests As Boolean, serviceItems As String, customers As String, groups As String, sortCodes As String, industries As String, territories As String, requestTypes As String, departments As String, areas As String, priorities As String, statuses As String)
            ' Turning off list-change events while rows are added means bound controls get no
            ' notification per added row. Events are turned back on once the reader and connection
            ' are closed.
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform),
                cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[getServiceInvoiceRun]"
                cmd.Parameters.AddWithValue("@TransactionDate", transactionDate)
                ' Each filter string is sent as a table-valued parameter through the
                ' AddTableParameter extension, one per dimension. How a string becomes table rows,
                ' and how an empty filter is treated, is decided by that extension and the
                ' procedure.
                cmd.Parameters.AddTableParameter("@ServiceItemId", serviceItems)
                cmd.Parameters.AddTableParameter("@CustomerId", customers)
                cmd.Parameters.AddTableParameter("@GroupId", groups)
                cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                cmd.Parameters.AddTableParameter("@IndustryId", industries)
                cmd.Parameters.AddTableParameter("@TerritoryId", territories)
                cmd.Parameters.AddTableParameter("@DepartmentId", departments)
                cmd.Parameters.AddTableParameter("@AreaId", areas)
                cmd.Parameters.AddTableParameter("@PriorityId", priorities)
                cmd.Parameters.AddTableParameter("@StatusId", statuses)
                cmd.Parameters.AddTableParameter("@RequestTypeId", requestTypes)
                ' The two include flags go to the procedure as plain values. They decide whether
                ' meter-reading rows and service-request rows are returned with the service item
                ' charges.
                cmd.Parameters.AddWithValue("@IncludeMeters", IncludeMeters)
                cmd.Parameters.AddWithValue("@IncludeServiceRequests", IncludeServiceRequests)

                Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Rows are added in the order the procedure returns them. Each row's
                    ' constructor performs its own customer lookup while this reader is still
                    ' open.
                    While edr.Read()
                        Add(ServiceInvoiceRunWizardInfo.GetObject(edr))
                    End While
                End Using
            End Using

            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' The numbering of transactions that will be created
        ''' </summary>
        Public Enum TransactionNumbering
            ''' <summary>
            ''' Invoices will be given automatic period bill numbers
            ''' </summary>
            AutomaticPeriodicBillNumbering
            ''' <summary>
            ''' Invoices will be given auto document numbers
            ''' </summary>
            AutomaticDocumentNumbering
        End Enum

    End Class

#End Region

End Namespace
