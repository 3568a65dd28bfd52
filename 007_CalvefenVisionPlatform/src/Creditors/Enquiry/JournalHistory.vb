' Supplier journal enquiry: JournalHistory holds a supplier id and a date window and supplies that
' supplier's journal lines on demand, while JournalLineInfoList and JournalLineInfo carry the
' lines as read-only rows. Fetching a JournalHistory sets the range to LastMonth and runs its
' rules, so the range rule fills StartDate and EndDate from the user's system date before any line
' is read. Reading LineList then calls JournalLineInfoList.GetList with the id and the current
' dates; this runs the getSupplierJournalLines procedure and builds one JournalLineInfo per
' returned row. The list stays cached until InvalidateData clears it, so a date change only shows
' in LineList after invalidation.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Enquiry

Namespace Creditors.Enquiry

    ''' <summary>
    ''' Editable root whose editable state is only the date window (DateRange, StartDate, EndDate);
    ''' the line list is derived from that window and the supplier id and is never set directly.
    ''' </summary>
    <Serializable()> _
    Public Class JournalHistory
        Inherits CalvefenBusinessBase(Of JournalHistory)
        Implements IInvalidateViewData

#Region " Business Methods "

        ''' <summary>
        ''' Managed property registrations. CSLA keys field storage, rules and authorization on
        ''' these, and the names passed to CheckRules and compared in CanWriteProperty come from
        ''' them, so the rules follow a property if it is renamed.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
        RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = _
        RegisterProperty(Of Date)(Function(c) c.EndDate)
        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = _
       RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' Cached line list. Nothing means it has not been loaded yet or was cleared by
        ''' InvalidateData.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JournalLineInfoList) = _
        RegisterProperty(Of JournalLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Properties and methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' StartDate and EndDate can be written by callers only while DateRange is Custom (see
        ''' CanWriteProperty). For preset ranges, SetStartEndDate fills them with LoadProperty.
        ''' </summary>
        Public Property StartDate() As Date
            Get
                Return MyBase.GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                MyBase.SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Public Property EndDate() As Date
            Get
                Return MyBase.GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                MyBase.SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Setting a range through SetProperty runs SetStartEndDate. That rule overwrites both
        ''' dates for the four preset choices and leaves them unchanged for Custom or any other
        ''' value.
        ''' </summary>
        Public Property DateRange() As DateChoice
            Get
                Return MyBase.GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                MyBase.SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loads on first read using the current Id, StartDate and EndDate. ReadProperty is used
        ''' for the Nothing test so that check bypasses read authorization. Later reads return the
        ''' same list until InvalidateData resets the field, so changing the dates alone does not
        ''' refresh it. Example: fetch with LastMonth, read LineList, switch to LastYear, and the
        ''' old month's lines are still returned until InvalidateData is called.
        ''' </summary>
        Public ReadOnly Property LineList() As JournalLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty,
                                 JournalLineInfoList.GetList(Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Rule wiring: StartDate is checked against EndDate, an EndDate change re-runs the
        ''' StartDate rules through the dependency, and a DateRange change recomputes both dates.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of JournalHistory) _
                        (AddressOf ValidateStartEnd, _StartDateProperty)
            ' A change to EndDate re-checks the StartDate rules, so the start/end message is
            ' raised or cleared whichever of the two dates the user edits.
            ValidationRules.AddDependentProperty _
                    (_EndDateProperty, _StartDateProperty)

            ValidationRules.AddRule(Of JournalHistory) _
                (AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Breaks only when the start is strictly later than the end; equal dates pass. Example:
        ''' start 1 Feb and end 31 Jan set the description below and return False, so the object
        ''' reports itself invalid until one of the dates moves.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As JournalHistory, ByVal e As RuleArgs) As Boolean

            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Used as a setter rather than a check: it always returns True but loads dates derived
        ''' from the system date for the chosen range. Example with system date 31 Mar: LastMonth
        ''' gives the last day of February (AddMonths clamps to the month's length) through 31 Mar;
        ''' LastQuarter gives 31 Dec through 31 Mar; LastThreeYears gives 31 Mar three years earlier
        ''' through 31 Mar. Custom and any unlisted value leave both dates as they were.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As JournalHistory, ByVal e As RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is needed here because CanWriteProperty refuses StartDate and
                    ' EndDate unless the range is Custom. It also stores the values without
                    ' running each date's rules one at a time.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' LoadProperty runs no rules, so the start/end check is run once here after both dates
            ' are in place.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

#End Region

#Region " Authorisation Rules "

        ''' <summary>
        ''' Makes StartDate and EndDate read-only unless DateRange is Custom, so a preset range
        ''' cannot be edited by hand into dates that no longer match it. Every other property, and
        ''' both dates under Custom, fall through to the base authorization. SetProperty consults
        ''' this before writing.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Server-side load for an existing supplier id. The order matters: the id and range are
        ''' stored first, then the range rule derives the dates, then the cache is cleared, so the
        ''' first LineList read uses valid dates.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JournalHistory, Integer))
            MyBase.LoadProperty(_IdProperty, criteria.Value)
            MyBase.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ' Runs SetStartEndDate, which fills the LastMonth dates and then validates them.
            MyBase.ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' Makes sure the first LineList read queries with the dates just set.
            InvalidateData()
        End Sub

        ''' <summary>
        ''' An id of zero or less creates a new object when CanAdd allows it. A positive id is
        ''' fetched when the user can either edit or access the type; otherwise a SecurityException
        ''' is raised. Example: id 42 for a user with access rights but no edit rights is still
        ''' fetched.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As JournalHistory

            If id <= 0 Then
                If CanAdd() Then
                    Return DataPortal.Create(Of JournalHistory)()
                Else
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(JournalHistory).Name))
                End If
            Else
                If CanEdit() OrElse CanAccess() Then
                    Return DataPortal.Fetch(Of JournalHistory)(New SingleCriteria(Of JournalHistory, Integer)(id))
                Else
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(JournalHistory).Name))
                End If
            End If

        End Function

#End Region

#Region " Implements "

        ''' <summary>
        ''' Drops the cached lines; the next LineList read fetches again using the id and dates in
        ''' force at that moment.
        ''' </summary>
        Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            MyBase.LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region


    End Class

    ''' <summary>
    ''' Read-only supplier journal line. It is also exposed through ITransactionLineViewerInfo and
    ''' IEnquiryDetail, whose members map onto its own fields further down.
    ''' </summary>
    <Serializable()> _
    Public Class JournalLineInfo
        Inherits CalvefenReadOnlyBase(Of JournalLineInfo)
        Implements Common.Enquiry.ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region " Attributes "

        ''' <summary>
        ''' CSLA stores the field values against these registrations; Child_Fetch fills them with
        ''' LoadProperty and the getters read them back.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AccountId)
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountType)
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _JournalDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JournalDescription)
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.AuditNo)
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = _
           RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Private Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.AccountCode)
        Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(Function(c) c.AccountDescription)
        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = _
         RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
      RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' Child_Fetch always loads this as Account and does not read it from a column.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = _
            RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

        ''' <summary>
        ''' Filled from the ForeignDebit and ForeignCredit columns.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = _
         RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = _
      RegisterProperty(Of Integer)(Function(c) c.AccountId)

#End Region

#Region " Properties And Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the SupplierJournalId column, while the line's own id, Id, comes from
        ''' SupplierJournalLineId.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Public ReadOnly Property AccountId() As Integer
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private interface implementation: the viewer's line id is this line's own Id.
        ''' </summary>
        Private ReadOnly Property TransactionLineId() As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property TransactionNumber() As String
            Get
                Return Me.GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property AccountType() As String
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property

        Public ReadOnly Property LineNumber() As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property JournalDescription() As String
            Get
                Return GetProperty(_JournalDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived from the enum member's name through the ToFriendlyName string extension, so
        ''' renaming a TransactionType member changes the text shown here.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, so it is reachable only inside the class; the IEnquiryDetail object type below
        ''' returns Account directly.
        ''' </summary>
        Private ReadOnly Property ObjectType() As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        Public ReadOnly Property Debit() As Decimal
            Get
                Return MyBase.GetProperty(_DebitProperty)
            End Get
        End Property

        Public ReadOnly Property Credit() As Decimal
            Get
                Return MyBase.GetProperty(_CreditProperty)
            End Get
        End Property

        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region " Implements "

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations, visible only through
        ''' the interface, and most simply pass through the public properties.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailLineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Always holds a value, because Child_Fetch loads SupplierJournal for every line.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailTransactionType() As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailTransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction: the nullable type comes back empty.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailAlternateTransactionType() As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so the interface sees id 0 here and for both
        ''' source order members below.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailAlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Detail rows point at the account, pairing AccountId with the Account object type.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetailObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.AccountId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.Account
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailAuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailSourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetailSourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Factory methods "

        ''' <summary>
        ''' Protected, so instances come only from GetObject or from derived types.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Reads only the reader's current row; the list's loop advances the reader between calls.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JournalLineInfo
            Return DataPortal.FetchChild(Of JournalLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Maps one row of getSupplierJournalLines by column name. TransactionType and ObjectType
        ''' are constants here, not columns, so every line gets the same pair.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader)

            ' Loaded before the column reads, since every line from this procedure is a supplier
            ' journal line.
            MyBase.LoadProperty(_TransactionTypeProperty, TransactionType.SupplierJournal)

            With edr
                MyBase.LoadProperty(_IdProperty, .GetInteger("SupplierJournalLineId"))
                MyBase.LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
                MyBase.LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                MyBase.LoadProperty(_DescriptionProperty, .GetString("Description"))
                MyBase.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                MyBase.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                MyBase.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                MyBase.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                MyBase.LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                MyBase.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                MyBase.LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                MyBase.LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                MyBase.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                MyBase.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                ' The Foreign columns feed Debit and Credit.
                MyBase.LoadProperty(_DebitProperty, .GetDecimal("ForeignDebit"))
                MyBase.LoadProperty(_CreditProperty, .GetDecimal("ForeignCredit"))
                MyBase.LoadProperty(_NotesProperty, .GetString("Notes"))
                MyBase.LoadProperty(_JournalDescriptionProperty, .GetString("JournalDescription"))
                MyBase.LoadProperty(_TransactionIdProperty, .GetInteger("SupplierJournalId"))
                MyBase.LoadProperty(_TransactionNumberProperty, .GetString("SupplierJournalNumber"))
                MyBase.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                MyBase.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                MyBase.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                MyBase.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                MyBase.LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                ' Kept in line with the IEnquiryDetail object type, which also reports Account.
                MyBase.LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                MyBase.LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of journal lines for one supplier and date window, loaded by a single
    ''' stored procedure call.
    ''' </summary>
    <Serializable()> _
    Public Class JournalLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JournalLineInfoList, JournalLineInfo)

#Region " Factory methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As JournalLineInfoList
            Return DataPortal.Fetch(Of JournalLineInfoList)(New JournalTransactionViewCriteria(startDate, endDate, accountId))
        End Function

        ''' <summary>
        ''' Unlocks the list for loading, adds one JournalLineInfo per row, then locks it again. An
        ''' empty result leaves an empty list rather than Nothing.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As JournalTransactionViewCriteria)

            ' The read-only list rejects Add while IsReadOnly is True, so loading needs it False.
            Me.IsReadOnly = False
            ' Turns off per-item change notifications while rows are added in bulk; they are
            ' turned back on after the load.
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdCheck = cm.Connection.CreateCommand
                    cmdCheck.CommandType = CommandType.StoredProcedure
                    cmdCheck.CommandText = "[cr].[getSupplierJournalLines]"
                    cmdCheck.Parameters.AddWithValue("@SupplierId", criteria.AccountId)
                    cmdCheck.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmdCheck.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each row becomes one JournalLineInfo, in the order the procedure returns
                    ' them.
                    Using edr As New Core.Data.ExtendedSafeDataReader(cmdCheck.ExecuteReader)
                        While edr.Read
                            Me.Add(JournalLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            ' Locks the list again and restores change notifications once all rows are in.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Carries the supplier id and date window through the data portal, which is why it is
        ''' Serializable. Being private, it can only be built by GetList.
        ''' </summary>
        <Serializable()> _
        Private Class JournalTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As DateTime
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            ''' <summary>
            ''' The parameter order is start, end, id, which differs from GetList's id, start, end;
            ''' callers must pass them in this order.
            ''' </summary>
            Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub

        End Class

#End Region

    End Class

End Namespace
