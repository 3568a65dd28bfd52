' Loads a case file history for one object and date range into a read-only list of read-only
' items. GetList wraps the object id, object type and dates in a ViewCriteria and passes it to the
' CSLA data portal, which calls DataPortal_Fetch. That method runs the [crm].[getCaseFileHistory]
' stored procedure for the current user and, for each row read, has CaseFileInfo.GetObject build
' one child through Child_Fetch. Each CaseFileInfo copies its row into registered CSLA properties
' and also implements IEnquiryDetail, reporting itself as a CaseFile whose object id is its case
' file id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace ContactManagement.Enquiry
#Region "CaseFileInfo"
''' <summary>
''' One read-only row of case file history, filled only by Child_Fetch from the current row of a
''' data reader.
''' </summary>
<Serializable()> _
Public Class CaseFileInfo

    Inherits CalvefenReadOnlyBase(Of CaseFileInfo)
    Implements IEnquiryDetail
    ''' <summary>
    ''' Of the IEnquiryDetail members, only ObjectId and ObjectType carry data here; the
    ''' transaction, alternate transaction, audit, line and source order members all return fixed
    ''' empty values (0 or Nothing).
    ''' </summary>
    Public ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the same value as Id, which Child_Fetch loads from the CaseFileId column, so enquiry
    ''' code working through IEnquiryDetail gets the case file's key.
    ''' </summary>
    Public ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
        Get
            Return Id
        End Get
    End Property

    Public ReadOnly Property ObjectType As Calvefen.Vision.Platform.Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
        Get
            Return Calvefen.Vision.Platform.Core.Enumerations.ObjectType.CaseFile
        End Get
    End Property

    Public ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property TransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Declared Private, so this member and SourceOrderLineId are reachable only through an
    ''' IEnquiryDetail reference, where they return 0.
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
#Region " Business Methods "

#Region "Properties"

#Region "Linked Object"

    ''' <summary>
    ''' Overrides the base Id with the registered property, loaded from the CaseFileId column.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property CaseFileNumber As String
        Get
            Return GetProperty(_CaseFileNumberProperty)
        End Get
    End Property

    Public ReadOnly Property CategoryCode As String
        Get
            Return GetProperty(_CategoryCodeProperty)
        End Get
    End Property

    Public ReadOnly Property CategoryDescription As String
        Get
            Return GetProperty(_CategoryDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' PartyCode and PartyName are loaded only when the row has a supplier or customer code;
    ''' otherwise Child_Fetch never sets them.
    ''' </summary>
    Public ReadOnly Property PartyCode As String
        Get
            Return GetProperty(_PartyCodeProperty)
        End Get
    End Property

    Public ReadOnly Property PartyName As String
        Get
            Return GetProperty(_PartyNameProperty)
        End Get
    End Property

    ''' <summary>
    ''' Holds "Supplier", "Customer" or, when the row has neither code, "Company".
    ''' </summary>
    Public ReadOnly Property PartyType As String
        Get
            Return GetProperty(_PartyTypeProperty)
        End Get
    End Property


    Public ReadOnly Property Subject As String
        Get
            Return GetProperty(_SubjectProperty)
        End Get
    End Property

    Public ReadOnly Property StatusCode As String
        Get
            Return GetProperty(_StatusCodeProperty)
        End Get
    End Property

    Public ReadOnly Property StatusDescription As String
        Get
            Return GetProperty(_StatusDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property PriorityCode As String
        Get
            Return GetProperty(_PriorityCodeProperty)
        End Get
    End Property

    Public ReadOnly Property PriorityDescription As String
        Get
            Return GetProperty(_PriorityDescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property PrioritySortOrder As Integer
        Get
            Return GetProperty(_PrioritySortOrderProperty)
        End Get
    End Property


    Public ReadOnly Property ProjectCode As String
        Get
            Return GetProperty(_ProjectCodeProperty)
        End Get
    End Property

    Public ReadOnly Property ProjectDescription As String
        Get
            Return GetProperty(_ProjectDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Filled from the UserName column of the result set.
    ''' </summary>
    Public ReadOnly Property AssignedToDescription As String
        Get
            Return GetProperty(_AssignedToDescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' StartedOn and CompletedOn are nullable and come from GetNullableDateTime, so an open case
    ''' can have no completion date.
    ''' </summary>
    Public ReadOnly Property StartedOn As Nullable(Of DateTime)
        Get
            Return GetProperty(_StartedOnProperty)
        End Get
    End Property

    Public ReadOnly Property CompletedOn As Nullable(Of DateTime)
        Get
            Return GetProperty(_CompletedOnProperty)
        End Get
    End Property

    Public ReadOnly Property CreatedBy As String
        Get
            Return GetProperty(_CreatedByProperty)
        End Get
    End Property

    Public ReadOnly Property CreatedOn As DateTime
        Get
            Return GetProperty(_CreatedOnProperty)
        End Get
    End Property

    Public ReadOnly Property LastModifiedBy As String
        Get
            Return GetProperty(_LastModifiedByProperty)
        End Get
    End Property

    Public ReadOnly Property LastModifiedOn As DateTime
        Get
            Return GetProperty(_LastModifiedOnProperty)
        End Get
    End Property

    ''' <summary>
    ''' Filled from the Issue column, not a column called Notes.
    ''' </summary>
    Public ReadOnly Property Notes As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
    End Property

    Public ReadOnly Property HasDocument As Boolean
        Get
            Return GetProperty(_HasDocumentProperty)
        End Get
    End Property
#End Region


#End Region


    ''' <summary>
    ''' Private so instances come only from the data portal through GetObject.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Called by CaseFileInfoList once per row; FetchChild creates the instance and runs
    ''' Child_Fetch with this same reader, already positioned on the current row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CaseFileInfo
        Return DataPortal.FetchChild(Of CaseFileInfo)(dr)
    End Function

    ''' <summary>
    ''' Reads only the current row and never calls Read, so the list's loop controls how far the
    ''' reader advances.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            ' Sets the default party type first so the branches below can overwrite it. Example:
            ' SupplierCode null and CustomerCode "C100" gives PartyType "Customer" with code
            ' "C100"; both null leaves "Company".
            LoadProperty(_PartyTypeProperty, "Company")

            ' Supplier is tested first, so when a row has both a supplier and a customer code, the
            ' customer columns are ignored.
            If Not .IsDBNull("SupplierCode") Then
                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyNameProperty, .GetString("SupplierName"))
                LoadProperty(_PartyTypeProperty, "Supplier")

            ElseIf Not .IsDBNull("CustomerCode") Then
                LoadProperty(_PartyCodeProperty, .GetString("CustomerCode"))
                LoadProperty(_PartyNameProperty, .GetString("CustomerName"))
                LoadProperty(_PartyTypeProperty, "Customer")
            End If

            LoadProperty(_IdProperty, .GetInteger("CaseFileId"))
            LoadProperty(_CaseFileNumberProperty, .GetString("CaseFileNumber"))

            LoadProperty(_CategoryCodeProperty, .GetString("CaseFileCategoryCode"))
            LoadProperty(_CategoryDescriptionProperty, .GetString("CaseFileCategoryDescription"))
            LoadProperty(_SubjectProperty, .GetString("Subject"))

            LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectName"))

            LoadProperty(_StatusCodeProperty, .GetString("StatusCode"))
            ' Reads the column named StatusDecription exactly as spelled here, so this name has to
            ' match what the stored procedure returns.
            LoadProperty(_StatusDescriptionProperty, .GetString("StatusDecription"))


            LoadProperty(_PriorityCodeProperty, .GetString("PriorityCode"))
            LoadProperty(_PriorityDescriptionProperty, .GetString("PriorityDescription"))
            ' Loaded as an integer alongside the priority code and description, so callers can
            ' order rows by priority rank rather than by code text.
            LoadProperty(_PrioritySortOrderProperty, .GetInteger("PrioritySortOrder"))

            LoadProperty(_AssignedToDescriptionProperty, .GetString("UserName"))
            LoadProperty(_StartedOnProperty, .GetNullableDateTime("StartedOn"))
            LoadProperty(_CompletedOnProperty, .GetNullableDateTime("CompletedOn"))

            LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
            ' CreatedOn and LastModifiedOn use the non-nullable GetDateTime, unlike the StartedOn
            ' and CompletedOn reads above.
            LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

            LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            LoadProperty(_NotesProperty, .GetString("Issue"))

        End With
    End Sub
#Region "Properties"

#Region " Private Fields "

#Region "Linked Object"


    ''' <summary>
    ''' Shared PropertyInfo keys registered once per type; GetProperty and LoadProperty use them to
    ''' store and read each value, and the lambda names the property each key belongs to.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Private Shared ReadOnly _CaseFileNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CaseFileNumber)

    Private Shared ReadOnly _CategoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CategoryCode)
    Private Shared ReadOnly _CategoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CategoryDescription)
    Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
    Private Shared ReadOnly _PartyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyName)
    Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyType)
    Private Shared ReadOnly _SubjectProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Subject)
    Private Shared ReadOnly _StatusCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusCode)
    Private Shared ReadOnly _StatusDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusDescription)
    Private Shared ReadOnly _PriorityCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityCode)
    Private Shared ReadOnly _PriorityDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriorityDescription)
    Private Shared ReadOnly _PrioritySortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PrioritySortOrder)
    Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
    Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
    Private Shared ReadOnly _AssignedToDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssignedToDescription)
    Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.StartedOn)
    Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.CompletedOn)
    Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
    Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
    Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#End Region


#End Region

#End Region

End Class

''' <summary>
''' Read-only collection of CaseFileInfo rows, built only through GetList and DataPortal_Fetch.
''' </summary>
<Serializable()> _
Public Class CaseFileInfoList
    Inherits CalvefenReadOnlyListBase(Of CaseFileInfoList, CaseFileInfo)

    ''' <summary>
    ''' Private so the list can only be created through the data portal.
    ''' </summary>
    Private Sub New()

    End Sub


    ''' <summary>
    ''' Friend, so only code in this assembly can request a history; the data portal picks the
    ''' DataPortal_Fetch overload whose parameter type matches ViewCriteria.
    ''' </summary>
    Friend Shared Function GetList(ByVal objectId As Integer, ByVal objectType As ObjectType, ByVal startDate As Date, ByVal endDate As Date) As CaseFileInfoList
        Return DataPortal.Fetch(Of CaseFileInfoList)(New ViewCriteria(objectId, objectType, startDate, endDate))
    End Function

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ViewCriteria)
        ' The list is unlocked so Add can run, and change events are suppressed so filling it
        ' raises no notification per row; both are reset at the end of the method.
        IsReadOnly = False
        RaiseListChangedEvents = False

        ' The Using blocks dispose the reader, command and connection manager in reverse order
        ' once all rows are read.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getCaseFileHistory]"
                ' The procedure receives the current principal's user id alongside the criteria,
                ' so the rows returned can depend on who is asking.
                cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)
                ' Dates are passed through unchanged; GetList always supplies both, so the
                ' criteria's Nothing defaults are overwritten before they are used.
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Each row read becomes exactly one item, in the order the procedure returns
                    ' them; an empty result leaves an empty list.
                    While dr.Read
                        Add(CaseFileInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' Immutable criteria carrier; its fields are set only in the constructor and exposed
    ''' read-only, and it is marked Serializable so it can be passed through the data portal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ViewCriteria
        Inherits CriteriaBase
#Region "Properties"

        ''' <summary>
        ''' Initialised to Nothing, which for Date is DateTime.MinValue, but the constructor
        ''' overwrites it and _EndDate.
        ''' </summary>
        Private _StartDate As Date = Nothing
        Public ReadOnly Property StartDate() As Date
            Get
                Return _StartDate
            End Get
        End Property

        Private _EndDate As Date = Nothing
        Public ReadOnly Property EndDate() As Date
            Get
                Return _EndDate
            End Get
        End Property

        Private _ObjectId As Integer
        Public ReadOnly Property ObjectId() As Integer
            Get
                Return _ObjectId
            End Get
        End Property


        Private _ObjectTypeId As Calvefen.Vision.Platform.Core.Enumerations.ObjectType
        Public ReadOnly Property ObjectTypeId() As Calvefen.Vision.Platform.Core.Enumerations.ObjectType
            Get
                Return _ObjectTypeId
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The only place the criteria values are set; the arguments are stored as given, with no
        ''' checks, so a start date later than the end date passes through unchanged.
        ''' </summary>
        Public Sub New(ByVal objectId As Integer, ByVal objectTypeId As Calvefen.Vision.Platform.Core.Enumerations.ObjectType, ByVal startDate As Date, ByVal endDate As Date)
            _StartDate = startDate
            _EndDate = endDate

            _ObjectId = objectId
            _ObjectTypeId = objectTypeId
        End Sub

    End Class

End Class
#End Region

End Namespace
