' Loads read-only contract enquiry data for one object, identified by an id and an object type.
' The generic base's data-portal fetch stores only the id. Its HeaderList and LineList getters
' each query the database on first read, passing that id and the subclass's ObjectType to
' ContractHeaderInfoList.GetList or ContractLineInfoList.GetList, and cache the result.
' ContractHeaderInfoList runs a stored procedure and turns each result row into a
' ContractHeaderInfo through the child data portal. ContractHeaderInfo exposes the row's columns
' and also implements IEnquiryDetail, mostly with default values.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common.Enquiry

    ''' <summary>
    ''' This non-generic class has no members. VB allows it to share its name with the generic base
    ''' below because the two differ in type-parameter count.
    ''' </summary>
    Public Class ContractEnquiry

    End Class

    ''' <summary>
    ''' The self-referencing constraint lets CalvefenBusinessBase(Of T) and SingleCriteria(Of T,
    ''' Int32) name the concrete subclass. Only the Id is loaded eagerly; both lists are deferred
    ''' until their properties are read.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ContractEnquiry(Of T As ContractEnquiry(Of T))
        Inherits CalvefenBusinessBase(Of T)

#Region "Base Classes"

#Region "Properties"

        ''' <summary>
        ''' The base getter always throws, so a subclass must override it before HeaderList or
        ''' LineList is read. Otherwise the first list access raises NotImplementedException before
        ''' any database call. The value is passed as the object type to both list queries.
        ''' </summary>
        Public Overridable ReadOnly Property ObjectType() As Enumerations.ObjectType
            Get
                Throw New NotImplementedException("LedgerType not set")
            End Get
        End Property

        ''' <summary>
        ''' Id has no setter and is loaded only by DataPortal_Fetch, so it stays 0 on an instance
        ''' that was never fetched.
        ''' </summary>
        Private Shared ReadOnly IdProperty As PropertyInfo(Of Int32) = _
         RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' No default is registered, so the field reads as Nothing until the first access of
        ''' HeaderList; that Nothing is the only "not loaded yet" marker.
        ''' </summary>
        Private Shared ReadOnly HeaderListProperty As PropertyInfo(Of ContractHeaderInfoList) = _
        RegisterProperty(Of ContractHeaderInfoList)(Function(c) c.HeaderList)
        Public ReadOnly Property HeaderList() As ContractHeaderInfoList
            Get
                ' ReadProperty reads the stored field without the authorization check that
                ' GetProperty applies, so the load decision does not depend on read permissions.
                If ReadProperty(HeaderListProperty) Is Nothing Then
                    ' LoadProperty stores the list without marking the object dirty or running
                    ' rules, so the lazy load does not make the enquiry look edited. For example,
                    ' with Id 42, the first read calls GetList(42, ObjectType) once and later
                    ' reads reuse that list. An empty list is not Nothing, so it counts as loaded.
                    ' If the query throws, the field stays Nothing and the next read tries again.
                    LoadProperty(HeaderListProperty, _
                                 ContractHeaderInfoList.GetList(Id, ObjectType))
                End If
                ' The cached list is returned through GetProperty, so normal read authorization
                ' still applies to the caller.
                Return GetProperty(HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly LineListProperty As PropertyInfo(Of ContractLineInfoList) = _
        RegisterProperty(Of ContractLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As ContractLineInfoList
            Get
                ' Same lazy pattern as HeaderList, with its own field, so reading only the headers
                ' never queries the lines, and the reverse.
                If ReadProperty(LineListProperty) Is Nothing Then
                    LoadProperty(LineListProperty, _
                                 ContractLineInfoList.GetList(Id, ObjectType))
                End If
                Return GetProperty(LineListProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' Add validation rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' No rules are added beyond those of the base class.
            MyBase.AddBusinessRules()
        End Sub

        ''' <summary>
        ''' Write permission is decided entirely by the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates a new object.
        ''' </summary>
        Protected Sub New()
            ' require use of factory method 
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal calls this private method by matching the criteria type. No database
        ''' work happens here, so the list queries run only when their properties are first read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Int32))

            ' criteria.Value is the Int32 key passed to the fetch; it becomes the id handed to
            ' both list queries.
            LoadProperty(IdProperty, criteria.Value)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only header row filled from one record of the header stored procedure. The
    ''' IEnquiryDetail members are implemented privately, so they can be reached only through an
    ''' IEnquiryDetail reference, not through ContractHeaderInfo itself.
    ''' </summary>
    <Serializable()> _
    Public Class ContractHeaderInfo
        Inherits CalvefenReadOnlyBase(Of ContractHeaderInfo)
        Implements IEnquiryDetail

#Region "Properties"

        ''' <summary>
        ''' Id comes from the row's ID column and is separate from ContractId, which the interface's
        ''' ObjectId reports.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = _
         RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractIdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.ContractId)
        Public ReadOnly Property ContractId() As Integer
            Get
                Return GetProperty(_ContractIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The contract's own start and end dates are kept apart from StartDate and EndDate; all
        ''' four are nullable and read from separate columns.
        ''' </summary>
        Private Shared ReadOnly _ContractStartDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.ContractStartDate)
        Public ReadOnly Property ContractStartDate() As Date?
            Get
                Return GetProperty(_ContractStartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractEndDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.ContractEndDate)
        Public ReadOnly Property ContractEndDate() As Date?
            Get
                Return GetProperty(_ContractEndDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.StartDate)
        Public ReadOnly Property StartDate() As Date?
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date?) = _
        RegisterProperty(Of Date?)(Function(c) c.EndDate)
        Public ReadOnly Property EndDate() As Date?
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other dates, ReviewDate is a non-nullable Date and is read with GetDateTime
        ''' rather than GetNullableDateTime.
        ''' </summary>
        Private Shared ReadOnly _ReviewDateProperty As PropertyInfo(Of Date) = _
        RegisterProperty(Of Date)(Function(c) c.ReviewDate)
        Public ReadOnly Property ReviewDate() As Date
            Get
                Return GetProperty(_ReviewDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _DetailsProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Details)
        Public ReadOnly Property Details() As String
            Get
                Return GetProperty(_DetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractTypeCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.ContractTypeCode)
        Public ReadOnly Property ContractTypeCode() As String
            Get
                Return GetProperty(_ContractTypeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ContractTypeDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.ContractTypeDescription)
        Public ReadOnly Property ContractTypeDescription() As String
            Get
                Return GetProperty(_ContractTypeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.PriorityCode)
        Public ReadOnly Property PriorityCode() As String
            Get
                Return GetProperty(_PriorityCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.PriorityDescription)
        Public ReadOnly Property PriorityDescription() As String
            Get
                Return GetProperty(_PriorityDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UseSpecialPricesProperty As PropertyInfo(Of Boolean) = _
       RegisterProperty(Of Boolean)(Function(c) c.UseSpecialPrices)
        Public ReadOnly Property UseSpecialPrices() As Boolean
            Get
                Return GetProperty(_UseSpecialPricesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Active is filled from the IsActive column, not from a column named Active.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = _
       RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = _
        RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field is typed DateTime but registered with Of Date; in VB these are the same type,
        ''' so the registration matches.
        ''' </summary>
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = _
        RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' The transaction-related interface members return Nothing. For Integer members that is 0,
        ''' and for the nullable TransactionType members it is no value, so a header row carries no
        ''' line or transaction link.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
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
        ''' ObjectId reports ContractId rather than the row's Id, so code using the interface sees
        ''' the contract's identity.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return ContractId
            End Get
        End Property

        ''' <summary>
        ''' This always reports None, whatever object type the list was queried with.
        ''' </summary>
        Private ReadOnly Property ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.None
            End Get
        End Property

        ''' <summary>
        ''' AuditNo returns an empty string rather than Nothing, so callers can use it without a
        ''' null check.
        ''' </summary>
        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Source order ids are 0 through Return Nothing on an Integer.
        ''' </summary>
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

#Region " Factory Methods "

        ''' <summary>
        ''' Instances are created only through GetObject and the child data portal.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
            ' require use of factory methods 
        End Sub

        ''' <summary>
        ''' FetchChild creates the object as a child and passes the reader to Child_Fetch. The
        ''' reader must already be positioned on a row, as it is inside the list's Read loop.
        ''' </summary>
        Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As ContractHeaderInfo
            Return DataPortal.FetchChild(Of ContractHeaderInfo)(edr)
        End Function

        ''' <summary>
        ''' Reads only the current row and never advances the reader. Each column name here must
        ''' match the stored procedure's result set, or the matching Get call fails.
        ''' </summary>
        Private Shadows Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            Dim rdr As Core.Data.ExtendedSafeDataReader = edr
            LoadProperty(_IdProperty, rdr.GetInteger("ID"))
            LoadProperty(_ContractStartDateProperty, rdr.GetNullableDateTime("ContractStartDate"))
            LoadProperty(_ContractEndDateProperty, rdr.GetNullableDateTime("ContractEndDate"))
            LoadProperty(_ContractIdProperty, rdr.GetInteger("ContractId"))
            LoadProperty(_StartDateProperty, rdr.GetNullableDateTime("StartDate"))
            LoadProperty(_EndDateProperty, rdr.GetNullableDateTime("EndDate"))
            LoadProperty(_ReviewDateProperty, rdr.GetDateTime("ReviewDate"))
            LoadProperty(_CodeProperty, rdr.GetString("Code"))
            LoadProperty(_DescriptionProperty, rdr.GetString("Description"))
            LoadProperty(_DetailsProperty, rdr.GetString("Details"))
            LoadProperty(_ContractTypeCodeProperty, rdr.GetString("ContractTypeCode"))
            LoadProperty(_ContractTypeDescriptionProperty, rdr.GetString("ContractTypeDescription"))
            LoadProperty(_PriorityCodeProperty, rdr.GetString("PriorityCode"))
            LoadProperty(_PriorityDescriptionProperty, rdr.GetString("PriorityDescription"))
            LoadProperty(_UseSpecialPricesProperty, rdr.GetBoolean("UseSpecialPrices"))
            ' The IsActive column maps to the Active property.
            LoadProperty(_ActiveProperty, rdr.GetBoolean("IsActive"))
            LoadProperty(_CreatedOnProperty, rdr.GetDateTime("CreatedOn"))
            LoadProperty(_CreatedByProperty, rdr.GetString("CreatedBy"))
            LoadProperty(_LastModifiedByProperty, rdr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, rdr.GetDateTime("LastModifiedOn"))
            ' HasDocument is read last; the order of these loads does not matter, since each reads
            ' by column name.
            LoadProperty(_HasDocumentProperty, rdr.GetBoolean("HasDocument"))

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of header rows, filled once by DataPortal_Fetch and then locked.
    ''' </summary>
    <Serializable()> _
    Public Class ContractHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of ContractHeaderInfoList, ContractHeaderInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' A private constructor leaves GetList as the only way to obtain a list.
        ''' </summary>
        Private Sub New()
            MyBase.New()
            ' require use of factory method 
        End Sub

        ''' <summary>
        ''' This criteria object carries the object id and type through the data portal. It is
        ''' Serializable so it can cross a remote data portal; the portal picks the DataPortal_Fetch
        ''' overload by this type.
        ''' </summary>
        <Serializable()> _
        Private Class ContractTransactionViewCriteria
            Inherits CriteriaBase

            Public Sub New(ObjectId As Integer, ObjectType As Enumerations.ObjectType)
                _ObjectId = ObjectId
                _VisionObjectType = ObjectType
            End Sub

            Private _ObjectId As Integer
            Public ReadOnly Property ObjectId As Integer
                Get
                    Return Me._ObjectId
                End Get
            End Property

            Private _VisionObjectType As Enumerations.ObjectType
            Public ReadOnly Property VisionObjectType As Enumerations.ObjectType
                Get
                    Return Me._VisionObjectType
                End Get
            End Property

        End Class

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Friend, so only code in this assembly, such as ContractEnquiry.HeaderList, can request a
        ''' list.
        ''' </summary>
        Friend Shared Function GetList(ObjectId As Integer, ObjectType As Enumerations.ObjectType) As ContractHeaderInfoList
            Return DataPortal.Fetch(Of ContractHeaderInfoList)( _
                    New ContractTransactionViewCriteria(ObjectId, ObjectType))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As ContractTransactionViewCriteria)
            ' IsReadOnly must be False for Add to succeed. List-changed events are switched off so
            ' bound controls are not notified once per added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            ' The nested Using blocks dispose the reader, then the command, then the connection
            ' context, including when the query throws.
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmm = ctx.Connection.CreateCommand
                    cmm.CommandType = CommandType.StoredProcedure
                    cmm.CommandText = "[cm].[getContractEnquiryHeaders]"

                    ' The parameter names must match those declared by the stored procedure. The
                    ' enum is passed as its value.
                    cmm.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                    cmm.Parameters.AddWithValue("@ObjectType", criteria.VisionObjectType)

                    Using edr As New Core.Data.ExtendedSafeDataReader(cmm.ExecuteReader)
                        ' Adds one ContractHeaderInfo per row, in result order. Zero rows gives an
                        ' empty list, which HeaderList then caches as loaded.
                        While edr.Read
                            Me.Add(ContractHeaderInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            ' After loading, the list is locked against changes and notifications resume for
            ' consumers.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
