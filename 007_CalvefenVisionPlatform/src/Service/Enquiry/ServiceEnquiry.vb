' Read-only service enquiry objects built on CSLA. ServiceItemInfoList runs the stored procedure
' [sv].[getServiceItemHistory] for an object id and object type, and turns each result row into a
' ServiceItemInfo through the child data portal. ServiceHistory(Of T) is the editable base for a
' history view. It holds the Id, the ObjectType and a date range, and loads HeaderList and
' LineList lazily from them, keeping each list until InvalidateData clears it. Picking a DateRange
' runs a rule that fills StartDate and EndDate; those two dates can only be edited by hand when
' the choice is Custom. The last three classes close the shared change-log, document and
' document-store list bases over this module's own types.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry

#Region " Business Objects "

#Region " ServiceItemInfo "

    ''' <summary>
    ''' One read-only row of service item data: codes and descriptions for the item, its group, its
    ''' sort code and its model. It also acts as an IEnquiryDetail, where only ObjectId and
    ''' ObjectType carry real values.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemInfo)
        Implements IEnquiryDetail

#Region " Business Methods "

        ''' <summary>
        ''' Returns the item code, so a bound list or combo shows the code rather than the type
        ''' name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Code
        End Function

#End Region

#Region " Business Properties "

        ''' <summary>
        ''' Overrides the base Id and is filled from the ServiceItemId column in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _UniqueIdentifierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UniqueIdentifier)
        Public ReadOnly Property UniqueIdentifier() As String
            Get
                Return GetProperty(_UniqueIdentifierProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceGroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceGroupCode)
        Public ReadOnly Property ServiceGroupCode() As String
            Get
                Return GetProperty(_ServiceGroupCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceGroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceGroupDescription)
        Public ReadOnly Property ServiceGroupDescription() As String
            Get
                Return GetProperty(_ServiceGroupDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SortCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeCode)
        Public ReadOnly Property SortCodeCode() As String
            Get
                Return GetProperty(_SortCodeCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        Public ReadOnly Property SortCodeDescription() As String
            Get
                Return GetProperty(_SortCodeDescriptionProperty)
            End Get
        End Property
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
        ''' <summary>
        ''' Filled from the HasDocument column of the result set. Nothing in this class checks it
        ''' against any document list.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' These private explicit implementations can only be reached through an IEnquiryDetail
        ''' reference. Every transaction, line, audit and source-order member returns 0 or Nothing
        ''' here.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' ObjectId maps to Id, and ObjectType is fixed to ServiceItem, so an enquiry consumer can
        ''' identify the row as this service item.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.ServiceItem
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Nothing returned as an Integer becomes 0 in VB, so this and SourceOrderLineId actually
        ''' yield 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor forces creation through the data portal (GetObject), so
        ''' properties are only set by Child_Fetch.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Wraps the reader in an object array so that FetchChild routes it to the Child_Fetch
        ''' overload. The reader must already be on a row; this call reads that row and does not
        ''' move the reader on.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemInfo
            Return DataPortal.FetchChild(Of ServiceItemInfo)(New Object() {dr})
        End Function

        ''' <summary>
        ''' The column names must match the procedure's result set. Note that ModelCode and
        ''' ModelDescription feed the ServiceModel properties. LoadProperty is used because the
        ''' properties have no setters and no rules need to run.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_UniqueIdentifierProperty, edr.GetString("UniqueIdentifier"))
            LoadProperty(_ServiceGroupCodeProperty, edr.GetString("ServiceGroupCode"))
            LoadProperty(_ServiceGroupDescriptionProperty, edr.GetString("ServiceGroupDescription"))
            LoadProperty(_SortCodeCodeProperty, edr.GetString("SortCodeCode"))
            LoadProperty(_SortCodeDescriptionProperty, edr.GetString("SortCodeDescription"))
            LoadProperty(_ServiceModelCodeProperty, edr.GetString("ModelCode"))
            LoadProperty(_ServiceModelDescriptionProperty, edr.GetString("ModelDescription"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
        End Sub

#End Region

    End Class

#End Region

#Region " ServiceItemInfoList "

    ''' <summary>
    ''' Read-only list of ServiceItemInfo rows for one object, loaded in a single query.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemInfoList, ServiceItemInfo)

#Region " Business Methods "

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that lists are only built through GetList and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

        ''' <summary>
        ''' DataPortal.Fetch picks the DataPortal_Fetch overload by the criteria type, so
        ''' ViewCriteria must stay the parameter type there.
        ''' </summary>
        Friend Shared Function GetList(ByVal ObjectId As Integer, ByVal ObjectTypeId As ObjectType) As ServiceItemInfoList
            Return DataPortal.Fetch(Of ServiceItemInfoList)(New ViewCriteria(ObjectId, ObjectTypeId))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ViewCriteria)
            ' The list is read-only once loaded, so the flag is lifted to let Add work.
            ' List-changed events are also held back so binding does not refresh on every row;
            ' both are put back after the read loop.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            ' Opens a Platform-type connection from the company connection manager. The nested
            ' Using blocks dispose the reader, the command and the manager in reverse order.
            Using ctx As ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceItemHistory]"
                    cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                    cmd.Parameters.AddWithValue("@ObjectTypeId", criteria.ObjectTypeId)

                    ' Each row read becomes one ServiceItemInfo. An empty result set leaves the
                    ' list empty rather than Nothing.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(ServiceItemInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Serializable so it can cross the data portal. Its values are fixed by the constructor
        ''' and exposed read-only.
        ''' </summary>
        <Serializable()> _
        Public NotInheritable Class ViewCriteria
            Inherits CriteriaBase

            Private _ObjectId As Integer
            Public ReadOnly Property ObjectId() As Integer
                Get
                    Return _ObjectId
                End Get
            End Property

            Private _ObjectTypeId As ObjectType
            Public ReadOnly Property ObjectTypeId() As ObjectType
                Get
                    Return _ObjectTypeId
                End Get
            End Property

            Public Sub New(ByVal ObjectId As Integer, ObjectTypeId As ObjectType)
                _ObjectId = ObjectId
                _ObjectTypeId = ObjectTypeId
            End Sub
        End Class

#End Region

    End Class

#End Region

#Region " ServiceHistory "

    ''' <summary>
    ''' The self-referencing type parameter lets the rules, the criteria and the base class work
    ''' with the concrete subclass type.
    ''' </summary>
    <Serializable()> _
    Public Class ServiceHistory(Of T As ServiceHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Provides access to the service items for the object.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of ServiceItemInfoList) = _
        RegisterProperty(Of ServiceItemInfoList)(Function(c) c.HeaderList)

        ''' <summary>
        ''' Loads on first read: if the field was never set or was cleared to Nothing, the list is
        ''' queried with the current Id and ObjectType. Later reads return the cached list until
        ''' InvalidateData clears it again.
        ''' </summary>
        Public ReadOnly Property HeaderList() As ServiceItemInfoList
            Get

                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse _
                    ReadProperty(_HeaderListProperty) Is Nothing Then

                    LoadProperty(_HeaderListProperty, _
                        ServiceItemInfoList.GetList(Me.Id, ObjectType))

                End If
                Return GetProperty(_HeaderListProperty)

            End Get
        End Property

        ''' <summary>
        ''' Provides access to the service requests for the object within the date range.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestInfoList) = _
        RegisterProperty(Of ServiceRequestInfoList)(Function(c) c.LineList)

        ''' <summary>
        ''' Loaded the same way as HeaderList, but the query also uses StartDate and EndDate as they
        ''' stand at load time. Nothing in this class clears the cached list when the dates change,
        ''' so a reload needs InvalidateData.
        ''' </summary>
        Public ReadOnly Property LineList() As ServiceRequestInfoList
            Get
                If Not FieldManager.FieldExists(_LineListProperty) OrElse _
                    ReadProperty(_LineListProperty) Is Nothing Then

                    LoadProperty(_LineListProperty, _
                        ServiceRequestInfoList.GetList(Me.Id, ObjectType, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)

            End Get
        End Property

        ''' <summary>
        ''' Protected so that subclasses can reach the field; here it is loaded only from the fetch
        ''' criteria.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


#Region " Date Range fields "

        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

        ''' <summary>
        ''' Overridable, and both lazy lists pass it to their queries, so a subclass's ObjectType
        ''' decides which kind of object's history is fetched.
        ''' </summary>
        Public Overridable ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get

        End Property

        ''' <summary>
        ''' Property indicating the date range dropdown
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = _
        RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        ''' <summary>
        ''' Setting this runs the SetStartEndDate rule registered for it, which can replace
        ''' StartDate and EndDate.
        ''' </summary>
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Start date range
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
        RegisterProperty(Of Date)(Function(c) c.StartDate)

        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' End Date Range
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = _
        RegisterProperty(Of Date)(Function(c) c.EndDate)

        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property


#End Region

#End Region

#Region " Constructors "

        Public Sub New()
        End Sub

#End Region

#Region " Validation Rules "


        ''' <summary>
        ''' ValidateStartEnd is attached to StartDate and SetStartEndDate to DateRange. The
        ''' dependent-property link makes a check of EndDate's rules also re-check StartDate's
        ''' rules, so editing either date re-runs the start-before-end test.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub


        ''' <summary>
        ''' Fails only when the start is strictly later than the end, so equal dates pass. The
        ''' message is attached to StartDate.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Dim RulePassed As Boolean

            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                RulePassed = False
            Else
                RulePassed = True
            End If

            Return RulePassed
        End Function

        ''' <summary>
        ''' For the four preset choices, the end date becomes the system date from
        ''' UserDefaultManager and the start date is shifted back from it. For example, LastQuarter
        ''' on a system date of day 31 of month 5 gives a start of day 28 or 29 of month 2, because
        ''' AddMonths clamps to the end of the shorter month. Custom or any other value leaves both
        ''' dates as they are. The rule always returns True, so DateRange itself never shows as
        ''' broken.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty writes the dates without going through CanWriteProperty, which
                    ' refuses them for preset choices. It also runs no rules for them.
                    target.LoadProperty(
                        _StartDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(
                        _EndDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(
                        _StartDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(
                        _EndDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(
                        _StartDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(
                        _EndDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(
                        _StartDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(
                        _EndDateProperty,
                        UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' The dates were loaded without rules, so StartDate's rules are re-checked by hand
            ' here to set or clear the start-after-end error for the new pair.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function


#End Region

        ''' <summary>
        ''' StartDate and EndDate can only be written through their setters when DateRange is
        ''' Custom. For every other choice, writes are refused before the base permission check is
        ''' reached.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If (propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name) Then
                If (DateRange <> DateChoice.Custom) Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function


#Region " Data Access "

        ''' <summary>
        ''' Loads the Id, sets the range to LastMonth and runs the DateRange rules so the dates are
        ''' computed; the rules are run here because LoadProperty runs no rules. It then clears both
        ''' lists so their first read uses these dates.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            Me.ValidationRules.CheckRules(_DateRangeProperty)
            InvalidateData()

        End Sub

        ''' <summary>
        ''' Sets both cached lists to Nothing, so the next read of HeaderList or LineList queries
        ''' again with the current Id, ObjectType and dates.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

            LoadProperty(_HeaderListProperty, DirectCast(Nothing, ServiceItemInfoList))
            LoadProperty(_LineListProperty, DirectCast(Nothing, ServiceRequestInfoList))

        End Sub
#End Region

    End Class


#End Region

#Region " Change Log "

    ''' <summary>
    ''' Change-log list closed over this module, with its log type fixed to ServiceItem.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ChangeLogInfoList
        Inherits Calvefen.Vision.Platform.Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList)

#Region " Contructors "

        Public Sub New()

        End Sub

#End Region

#Region " Overrides "

        ''' <summary>
        ''' The generic base reads this to pick which change-log type to list; here it is always
        ''' ServiceItem.
        ''' </summary>
        Protected Overrides ReadOnly Property LogType() As Calvefen.Vision.Platform.Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).ChangeLogTypes
            Get
                Return ChangeLogTypes.ServiceItem
            End Get
        End Property

#End Region

    End Class

#End Region

#Region " Document List "

    ''' <summary>
    ''' Closes the shared document list base over this type; it adds no members beyond a public
    ''' constructor.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DocumentInfoList
        Inherits Calvefen.Vision.Platform.Common.Enquiry.DocumentInfoList(Of DocumentInfoList)


#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

    End Class

#End Region

#Region " Document Store List "

    ''' <summary>
    ''' Closes the shared document-store list base the same way, with only a public constructor.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DocumentStoreInfoList
        Inherits Calvefen.Vision.Platform.Common.Enquiry.DocumentStoreInfoList(Of DocumentStoreInfoList)

#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

    End Class

#End Region

#End Region


End Namespace
