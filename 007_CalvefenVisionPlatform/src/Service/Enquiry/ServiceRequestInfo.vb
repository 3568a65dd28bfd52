' Holds a read-only snapshot of one service request row for enquiry screens. A caller in the same
' assembly passes an open data reader to GetObject, and the data portal creates the object and
' runs Child_Fetch to copy columns into CSLA managed properties. Most of the data comes as code
' and description pairs for item, model, group, status, department, area and request type, plus
' the logged, started, completed and cancelled dates. IsOpen is not read from a column;
' Child_Fetch derives it from OpenStatus after loading. The private IEnquiryDetail members let
' generic enquiry code handle the record, with ObjectId mapped to Id and the transaction and order
' members fixed at 0 or Nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

    ''' <summary>
    ''' CSLA objects must be serializable so the data portal can move them between its client and
    ''' server sides.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestInfo
        Inherits CalvefenReadOnlyBase(Of ServiceRequestInfo)

        Implements Core.IEnquiryDetail


#Region "Business Properties"

        ''' <summary>
        ''' Each PropertyInfo is shared and registered once per type; the lambda ties it to the
        ''' property of the same name, and GetProperty and LoadProperty use it as the key into the
        ''' managed field store.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id, is loaded from the ServiceRequestId column and is also what
        ''' IEnquiryDetail.ObjectId reports.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Holds the request's display number, loaded as a string, while the numeric key lives in
        ''' Id.
        ''' </summary>
        Private Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)
        Public ReadOnly Property ServiceRequestNumber() As String
            Get
                Return GetProperty(_ServiceRequestNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceItemCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemCode)

        Public ReadOnly Property ServiceItemCode() As String

            Get
                Return GetProperty(_ServiceItemCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemDescription)

        Public ReadOnly Property ServiceItemDescription() As String

            Get
                Return GetProperty(_ServiceItemDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The model pair is loaded from the ModelCode and ModelDescription columns, not from
        ''' columns named after the properties.
        ''' </summary>
        Private Shared ReadOnly _ServiceModelCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceModelCode)

        Public ReadOnly Property ServiceModelCode() As String

            Get
                Return GetProperty(_ServiceModelCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceModelDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceModelDescription)

        Public ReadOnly Property ServiceModelDescription() As String

            Get
                Return GetProperty(_ServiceModelDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupCode)

        Public ReadOnly Property GroupCode() As String
            Get
                Return GetProperty(_GroupCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)

        Public ReadOnly Property GroupDescription() As String
            Get
                Return GetProperty(_GroupDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)

        Public ReadOnly Property Issue() As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property


        ''' <summary>
        ''' Holds a free-form status code and description, separate from the OpenStatus enum that
        ''' drives IsOpen.
        ''' </summary>
        Private Shared ReadOnly _StatusCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusCode)

        Public ReadOnly Property StatusCode() As String
            Get
                Return GetProperty(_StatusCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _StatusDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusDescription)

        Public ReadOnly Property StatusDescription() As String
            Get
                Return GetProperty(_StatusDescriptionProperty)
            End Get
        End Property


        Private Shared ReadOnly _DepartmentCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepartmentCode)

        Public ReadOnly Property DepartmentCode() As String
            Get
                Return GetProperty(_DepartmentCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepartmentDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DepartmentDescription)

        Public ReadOnly Property DepartmentDescription() As String
            Get
                Return GetProperty(_DepartmentDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AreaCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AreaCode)

        Public ReadOnly Property AreaCode() As String
            Get
                Return GetProperty(_AreaCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AreaDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AreaDescription)

        Public ReadOnly Property AreaDescription() As String
            Get
                Return GetProperty(_AreaDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestTypeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestTypeCode)

        Public ReadOnly Property RequestTypeCode() As String
            Get
                Return GetProperty(_RequestTypeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _RequestTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestTypeDescription)

        Public ReadOnly Property RequestTypeDescription() As String
            Get
                Return GetProperty(_RequestTypeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' LoggedOn is a plain DateTime read with GetDateTime, so the query must always supply this
        ''' column, unlike the three nullable dates below.
        ''' </summary>
        Private Shared ReadOnly _LoggedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LoggedOn)

        Public ReadOnly Property LoggedOn() As DateTime
            Get
                Return GetProperty(_LoggedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, and loaded with GetNullableDateTime so a row without a start value can be
        ''' carried as Nothing; CompletedOn and CancelledOn follow the same pattern.
        ''' </summary>
        Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.StartedOn)

        Public ReadOnly Property StartedOn() As DateTime?
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.CompletedOn)

        Public ReadOnly Property CompletedOn() As DateTime?
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _CancelledOnProperty As PropertyInfo(Of DateTime?) = RegisterProperty(Of DateTime?)(Function(c) c.CancelledOn)

        Public ReadOnly Property CancelledOn() As DateTime?
            Get
                Return GetProperty(_CancelledOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the OpenStatus column through GetEnum; IsOpen and OpenStatusName are both
        ''' derived from this value.
        ''' </summary>
        Private Shared ReadOnly _OpenStatusProperty As PropertyInfo(Of OpenStatus) = RegisterProperty(Of OpenStatus)(Function(c) c.OpenStatus)

        Public ReadOnly Property OpenStatus() As OpenStatus
            Get
                Return GetProperty(_OpenStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' The getter does not read the field store; it computes the text on each call by passing
        ''' the enum member's name through the ToFriendlyName extension.
        ''' </summary>
        Private Shared ReadOnly _OpenStatusNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OpenStatusName)

        Public ReadOnly Property OpenStatusName() As String
            Get
                Return OpenStatus.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' No column feeds this property; Child_Fetch sets it only after OpenStatus has been
        ''' loaded.
        ''' </summary>
        Private Shared ReadOnly _IsOpenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsOpen)

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return GetProperty(_IsOpenProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded directly from the HasDocument column.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ' LineNumber
        Private ReadOnly Property __LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                ' IEnquiryDetail members are implemented privately, so they are reachable only
                ' through an interface reference; the line number is fixed at 0.
                Return 0
            End Get
        End Property


        Private ReadOnly Property __TransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                ' Returns Nothing, so callers get a nullable TransactionType with no value.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property __TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                ' Fixed at 0; no transaction id is carried by this record.
                Return 0
            End Get
        End Property

        ' The alternate transaction type.
        Private ReadOnly Property __AlternateTransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' Nothing here means HasValue is False for callers.
                Return Nothing
            End Get
        End Property

        ' The alternate transaction id.
        Private ReadOnly Property __AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                ' Fixed at 0, like the primary transaction id.
                Return 0
            End Get
        End Property

        ' ObjectId
        Private ReadOnly Property __ObjectId() As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                ' Reuses Id, so enquiry code that opens the underlying object receives the
                ' ServiceRequestId value.
                Return Me.Id
            End Get
        End Property

        ' ObjectType
        Private ReadOnly Property __ObjectType() As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' Always ServiceRequest; together with ObjectId this tells a generic consumer
                ' which kind of record the id refers to.
                Return Enumerations.ObjectType.ServiceRequest
            End Get
        End Property

        ' AuditNo
        Private ReadOnly Property __AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                ' No audit number is carried, so callers get a null string.
                Return Nothing
            End Get
        End Property

        ' The source order id.
        Private ReadOnly Property __SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                ' In VB, Return Nothing from an Integer property yields the default 0, so callers
                ' see 0 rather than a null.
                Return Nothing
            End Get
        End Property

        ' The source order line Id
        Private ReadOnly Property __SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                ' As with SourceOrderId, Nothing becomes 0 for an Integer.
                Return Nothing
            End Get
        End Property


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances come only through GetObject; the data portal creates them itself
        ''' rather than through a public constructor.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' The reader must already be positioned on the row, because Child_Fetch reads columns
        ''' without calling Read; FetchChild creates the object and passes dr on to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceRequestInfo
            Return DataPortal.FetchChild(Of ServiceRequestInfo)(dr)
        End Function


#End Region

        ''' <summary>
        ''' Invoked by the data portal for FetchChild; LoadProperty writes straight into the managed
        ''' fields, which read-only properties with no setters require.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The key column is ServiceRequestId, stored under Id.
            LoadProperty(_IdProperty, edr.GetInteger("ServiceRequestId"))
            LoadProperty(_ServiceRequestNumberProperty, edr.GetString("ServiceRequestNumber"))

            LoadProperty(_ServiceItemCodeProperty, edr.GetString("ServiceItemCode"))
            LoadProperty(_ServiceItemDescriptionProperty, edr.GetString("ServiceItemDescription"))

            ' Note the column names differ from the property names here.
            LoadProperty(_ServiceModelCodeProperty, edr.GetString("ModelCode"))
            LoadProperty(_ServiceModelDescriptionProperty, edr.GetString("ModelDescription"))

            LoadProperty(_GroupCodeProperty, edr.GetString("GroupCode"))
            LoadProperty(_GroupDescriptionProperty, edr.GetString("GroupDescription"))

            LoadProperty(_IssueProperty, edr.GetString("Issue"))

            LoadProperty(_StatusCodeProperty, edr.GetString("StatusCode"))
            LoadProperty(_StatusDescriptionProperty, edr.GetString("StatusDescription"))

            LoadProperty(_DepartmentCodeProperty, edr.GetString("DepartmentCode"))
            LoadProperty(_DepartmentDescriptionProperty, edr.GetString("DepartmentDescription"))

            LoadProperty(_AreaCodeProperty, edr.GetString("AreaCode"))
            LoadProperty(_AreaDescriptionProperty, edr.GetString("AreaDescription"))

            LoadProperty(_RequestTypeCodeProperty, edr.GetString("RequestTypeCode"))
            LoadProperty(_RequestTypeDescriptionProperty, edr.GetString("RequestTypeDescription"))

            ' A null in this column would not fit the non-nullable property, so this column is
            ' read with GetDateTime and not the nullable reader used below.
            LoadProperty(_LoggedOnProperty, edr.GetDateTime("LoggedOn"))

            LoadProperty(_StartedOnProperty, edr.GetNullableDateTime("StartedOn"))

            LoadProperty(_CompletedOnProperty, edr.GetNullableDateTime("CompletedOn"))

            LoadProperty(_CancelledOnProperty, edr.GetNullableDateTime("CancelledOn"))

            ' This must come before the IsOpen block, which reads OpenStatus through its property.
            LoadProperty(_OpenStatusProperty, edr.GetEnum(Of OpenStatus)("OpenStatus"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' Only Closed gives False; for example any other OpenStatus member loaded above sets
            ' IsOpen to True, so adding new enum values makes them count as open unless this test
            ' changes.
            If OpenStatus = Enumerations.OpenStatus.Closed Then

                LoadProperty(_IsOpenProperty, False)

            Else

                LoadProperty(_IsOpenProperty, True)

            End If

        End Sub
    End Class

End Namespace
