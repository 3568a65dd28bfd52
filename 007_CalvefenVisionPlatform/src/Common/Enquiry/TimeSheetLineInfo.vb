' Loads and exposes read-only timesheet line rows for enquiry and transaction-line viewing.
' TimeSheetLineInfoList.GetList packs its arguments into a criteria object and calls
' DataPortal.Fetch. This runs DataPortal_Fetch, which calls a stored procedure and wraps the
' result in an ExtendedSafeDataReader. For each row it calls TimeSheetLineInfo.GetObject, which
' goes through DataPortal.FetchChild to Child_Fetch, and Child_Fetch copies the current row's
' columns into private fields. The list is unlocked only while it is being filled. Each line then
' serves its data through ITransactionLineViewerInfo and IEnquiryDetail, where some members
' forward to real values and others return fixed values.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    ''' <summary>
    ''' One row of the timesheet line result. Every backing field is written only in Child_Fetch,
    ''' and every property is read-only, so a line never changes after it is fetched.
    ''' </summary>
    <Serializable()> _
    Public Class TimeSheetLineInfo
        Inherits CalvefenReadOnlyBase(Of TimeSheetLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " Business Properties and Methods "

#Region "Public Properties"

        '' Header Info '' 
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                ' This value comes from the "TimeSheetId" column, so it identifies the timesheet
                ' header that the line belongs to. The line's own key is held in _Id.
                Return _TransactionId
            End Get
        End Property
        Private _TransactionId As Integer

        Public ReadOnly Property TransactionType As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                ' The value is fixed to Timesheet for every row and is never read from the data.
                ' The per-row kind of line is TimeSheetLineType, which is a separate value.
                Return Enumerations.TransactionType.Timesheet
            End Get
        End Property

        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' The name is built from the enum member's name through the ToFriendlyName
                ' extension, so renaming the enum member changes the displayed text.
                Return _
                    (TransactionType.ToString).ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' This is filled from the numeric "TimeSheetLineTypeId" column, which GetEnum converts to
        ''' the enum.
        ''' </summary>
        Public ReadOnly Property TimeSheetLineType As TimesheetLineType
            Get
                Return _TimeSheetLineType
            End Get
        End Property
        Private _TimeSheetLineType As TimesheetLineType

        Public ReadOnly Property LineNo As Integer
            Get
                Return _LineNo
            End Get
        End Property
        Private _LineNo As Integer

        ''' <summary>
        ''' This is read from the "TimeSheetNumber" column, so every line of the same timesheet
        ''' carries the same header number.
        ''' </summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                Return _TransactionNumber
            End Get
        End Property
        Private _TransactionNumber As String

        Public ReadOnly Property TransactionDate As System.DateTime
            Get
                Return _TransactionDate
            End Get
        End Property
        Private _TransactionDate As System.DateTime

        Public ReadOnly Property AuditNo As String
            Get
                Return _AuditNo
            End Get
        End Property
        Private _AuditNo As String

        '' LINE INFO '' 
        Public ReadOnly Property Reference As String
            Get
                Return _Reference
            End Get
        End Property
        Private _Reference As String

        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        '' STAFF INFO '' 
        Public ReadOnly Property StaffId As Integer
            Get
                Return _StaffId
            End Get
        End Property
        Private _StaffId As Integer

        Public ReadOnly Property StaffCode As String
            Get
                Return _StaffCode
            End Get
        End Property
        Private _StaffCode As String

        Public ReadOnly Property StaffName As String
            Get
                Return _StaffName
            End Get
        End Property
        Private _StaffName As String

        '' Labour Type INFO '' 
        Public ReadOnly Property LabourTypeId As Integer
            Get
                Return _LabourTypeId
            End Get
        End Property
        Private _LabourTypeId As Integer

        Public ReadOnly Property LabourTypeCode As String
            Get
                Return _LabourTypeCode
            End Get
        End Property
        Private _LabourTypeCode As String

        Public ReadOnly Property LabourTypeDescription As String
            Get
                Return _LabourTypeDescription
            End Get
        End Property
        Private _LabourTypeDescription As String

        '' ACCOUNT INFO '' 
        Public ReadOnly Property AccountId As Integer
            Get
                Return _AccountId
            End Get
        End Property
        Private _AccountId As Integer

        Public ReadOnly Property AccountCode As String
            Get
                Return _AccountCode
            End Get
        End Property
        Private _AccountCode As String

        Public ReadOnly Property AccountDescription As String
            Get
                Return _AccountDescription
            End Get
        End Property
        Private _AccountDescription As String

        '' PROJECT INFO '' 
        Public ReadOnly Property ProjectId As Integer
            Get
                Return _ProjectId
            End Get
        End Property
        Private _ProjectId As Integer

        Public ReadOnly Property ProjectCode As String
            Get
                Return _ProjectCode
            End Get
        End Property
        Private _ProjectCode As String

        Public ReadOnly Property ProjectDescription As String
            Get
                Return _ProjectDescription
            End Get
        End Property
        Private _ProjectDescription As String

        '' LABOUR RATE INFO '' 
        Public ReadOnly Property LabourRateId As Integer
            Get
                Return _LabourRateId
            End Get
        End Property
        Private _LabourRateId As Integer

        Public ReadOnly Property LabourRateCode As String
            Get
                Return _LabourRateCode
            End Get
        End Property
        Private _LabourRateCode As String

        Public ReadOnly Property LabourRateDescription As String
            Get
                Return _LabourRateDescription
            End Get
        End Property
        Private _LabourRateDescription As String

        '' STAGE INFO '' 
        Public ReadOnly Property StageId As Integer
            Get
                Return _StageId
            End Get
        End Property
        Private _StageId As Integer

        Public ReadOnly Property StageCode As String
            Get
                Return _StageCode
            End Get
        End Property
        Private _StageCode As String

        Public ReadOnly Property StageDescription As String
            Get
                Return _StageDescription
            End Get
        End Property
        Private _StageDescription As String

        '' COST CENTRE INFO '' 
        Public ReadOnly Property CostCentreId As Integer
            Get
                Return _CostCentreId
            End Get
        End Property
        Private _CostCentreId As Integer

        Public ReadOnly Property CostCentreCode As String
            Get
                Return _CostCentreCode
            End Get
        End Property
        Private _CostCentreCode As String

        Public ReadOnly Property CostCentreDescription As String
            Get
                Return _CostCentreDescription
            End Get
        End Property
        Private _CostCentreDescription As String

        '' COST CATEGORY INFO '' 
        Public ReadOnly Property CostCategoryId As Integer
            Get
                Return _CostCategoryId
            End Get
        End Property
        Private _CostCategoryId As Integer

        Public ReadOnly Property CostCategoryCode As String
            Get
                Return _CostCategoryCode
            End Get
        End Property
        Private _CostCategoryCode As String

        Public ReadOnly Property CostCategoryDescription As String
            Get
                Return _CostCategoryDescription
            End Get
        End Property
        Private _CostCategoryDescription As String

        '' INVOICE FIELDS '' 
        Public ReadOnly Property QtyHours As Decimal
            Get
                Return _QtyHours
            End Get
        End Property

        Private _QtyHours As Decimal

        Public ReadOnly Property QtyUnits As Decimal
            Get
                Return _QtyUnits
            End Get
        End Property
        Private _QtyUnits As Decimal

        Public ReadOnly Property UnitCost As Decimal
            Get
                Return _UnitCost
            End Get
        End Property
        Private _UnitCost As Decimal

        Public ReadOnly Property Cost As Decimal
            Get
                Return _Cost
            End Get
        End Property
        Private _Cost As Decimal

        Public ReadOnly Property UnitCharge As Decimal
            Get
                Return _UnitCharge
            End Get
        End Property
        Private _UnitCharge As Decimal

        Public ReadOnly Property Charge As Decimal
            Get
                Return _Charge
            End Get
        End Property
        Private _Charge As Decimal

        ''' <summary>
        ''' The start and end times are taken as stored, and nothing here checks that the end comes
        ''' after the start.
        ''' </summary>
        Public ReadOnly Property StartDateTime As System.DateTime
            Get
                Return _StartDateTime
            End Get
        End Property
        Private _StartDateTime As System.DateTime

        Public ReadOnly Property EndDateTime As System.DateTime
            Get
                Return _EndDateTime
            End Get
        End Property
        Private _EndDateTime As System.DateTime

        Public ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property
        Private _Notes As String

        Public ReadOnly Property HasDocument As Boolean
            Get
                Return _HasDocument
            End Get
        End Property
        Private _HasDocument As Boolean

        '' DETAILS FIELDS '' 
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return _LastModifiedBy
            End Get
        End Property
        Private _LastModifiedBy As String

        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return _LastModifiedOn
            End Get
        End Property
        Private _LastModifiedOn As Date

        Public ReadOnly Property CreatedBy As String
            Get
                Return _CreatedBy
            End Get
        End Property
        Private _CreatedBy As String

        Public ReadOnly Property CreatedOn As Date
            Get
                Return _CreatedOn
            End Get
        End Property
        Private _CreatedOn As Date

        ''' <summary>
        ''' This is filled from the "TimeSheetLineId" column. TransactionLineId returns the same
        ''' field.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Protected Shared ReadOnly _ObjectTypeProperty As Enumerations.ObjectType

        ''' <summary>
        ''' The IEnquiryDetail members are Private, so they can be reached only through that
        ''' interface. This keeps names such as EnquiryAuditNo off the class's public surface.
        ''' LineNumber simply forwards LineNo.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNo
            End Get
        End Property

        ''' <summary>
        ''' The constant Timesheet type is returned here wrapped in a Nullable, to fit the
        ''' interface's TransactionType? signature.
        ''' </summary>
        Private ReadOnly Property EnquiryTransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property EnquiryTransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing for a TransactionType? gives a nullable with no value, which means a
        ''' timesheet line reports no alternate transaction.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' For an Integer, Return Nothing yields 0. The same applies to ObjectId, SourceOrderId and
        ''' SourceOrderLineId below, so through IEnquiryDetail all four always read as 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Every line reports ObjectType.None through the enquiry interface, whatever row it came
        ''' from.
        ''' </summary>
        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.None
            End Get
        End Property

        Private ReadOnly Property EnquiryAuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' This returns the same line key as Id, for viewers that use ITransactionLineViewerInfo.
        ''' </summary>
        Public ReadOnly Property TransactionLineId As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return _Id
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

#End Region

#Region "Constructor"

        ''' <summary>
        ''' The constructor is not public, so callers obtain instances through GetObject and the
        ''' data portal rather than with New.
        ''' </summary>
        Protected Sub New()
            ' Deliberately Blank
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The list's fetch calls this once per row. The reader must already have been advanced
        ''' with Read, because FetchChild creates the instance and passes the reader on to
        ''' Child_Fetch, which reads the current row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As TimeSheetLineInfo
            Return DataPortal.FetchChild(Of TimeSheetLineInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' Each column name here must exist in the result set of the stored procedure. If the
            ' procedure renames or drops a column, the fetch fails at that read.
            With edr
                '' Header Info'' '
                _Id = .GetInteger("TimeSheetLineId")
                _LineNo = .GetInteger("LineNo")
                _TimeSheetLineType = .GetEnum(Of TimesheetLineType)("TimeSheetLineTypeId")
                _TransactionDate = .GetDateTime("TransactionDate")
                _Reference = .GetString("Reference")
                _Description = .GetString("Description")

                '' Staff Info'' '
                _StaffId = .GetInteger("StaffId")
                _StaffCode = .GetString("StaffCode")
                _StaffName = .GetString("StaffName")

                '' Labour Info'' '
                _LabourTypeId = .GetInteger("LabourTypeId")
                _LabourTypeCode = .GetString("LabourTypeCode")
                _LabourTypeDescription = .GetString("LabourTypeDescription")

                '' Account Info'' '
                _AccountId = .GetInteger("AccountId")
                _AccountCode = .GetString("AccountCode")
                _AccountDescription = .GetString("AccountDescription")

                '' Project Info'' '
                _ProjectId = .GetInteger("ProjectId")
                _ProjectCode = .GetString("ProjectCode")
                _ProjectDescription = .GetString("ProjectDescription")

                '' Labour Rate Info'' '
                _LabourRateId = .GetInteger("LabourRateId")
                _LabourRateCode = .GetString("LabourRateCode")
                _LabourRateDescription = .GetString("LabourRateDescription")

                '' Stage Info'' '
                _StageId = .GetInteger("StageId")
                _StageCode = .GetString("StageCode")
                _StageDescription = .GetString("StageDescription")

                '' Cost Centre Info'' '
                _CostCentreId = .GetInteger("CostCentreId")
                _CostCentreCode = .GetString("CostCentreCode")
                _CostCentreDescription = .GetString("CostCentreDescription")

                '' Cost Category Info'' '
                _CostCategoryId = .GetInteger("CostCategoryId")
                _CostCategoryCode = .GetString("CostCategoryCode")
                _CostCategoryDescription = .GetString("CostCategoryDescription")

                '' INVOICE FIELDS'' '
                _QtyHours = .GetDecimal("QtyHours")
                _QtyUnits = .GetDecimal("QtyUnits")
                _UnitCost = .GetDecimal("UnitCost")
                _Cost = .GetDecimal("Cost")
                _UnitCharge = .GetDecimal("UnitCharge")
                _Charge = .GetDecimal("Charge")
                _StartDateTime = .GetDateTime("StartDateTime")
                _EndDateTime = .GetDateTime("EndDateTime")
                _Notes = .GetString("Notes")

                ' These header values are repeated on every line. TimeSheetId feeds TransactionId,
                ' which is the value that the enquiry interface exposes as its transaction id.
                _TransactionId = .GetInteger("TimeSheetId")
                _TransactionNumber = .GetString("TimeSheetNumber")
                _HasDocument = .GetBoolean("HasDocument")
                _AuditNo = .GetString("AuditNo")

                '' DETAILS FIELDS'' '
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedOn = .GetDateTime("LastModifiedOn")
                _CreatedBy = .GetString("CreatedBy")
                _CreatedOn = .GetDateTime("CreatedOn")

            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A read-only collection of TimeSheetLineInfo. It is filled only by DataPortal_Fetch, one item
    ''' per row returned by the stored procedure.
    ''' </summary>
    <Serializable()> _
    Public Class TimeSheetLineInfoList
        Inherits CalvefenReadOnlyListBase(Of TimeSheetLineInfoList, TimeSheetLineInfo)

#Region " Constructor "

        ''' <summary>
        ''' The constructor is private, so GetList is the only way to obtain a list.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Carries the four filter values through the data portal. It is marked Serializable so
        ''' that it can be sent along with the fetch request.
        ''' </summary>
        <Serializable()> _
         Private Class JobTransactionViewCriteria
            Inherits CriteriaBase

            Public ReadOnly Property StartDate As Date
                Get
                    Return _startDate
                End Get
            End Property
            Private _startDate As Date

            Public ReadOnly Property EndDate As Date
                Get
                    Return _endDate
                End Get
            End Property
            Private _endDate As Date

            Public ReadOnly Property AccountId As Integer
                Get
                    Return _accountId
                End Get
            End Property
            Private _accountId As Integer

            Public ReadOnly Property ObjectTypeId As Enumerations.ObjectType
                Get
                    Return _ObjectTypeId
                End Get
            End Property
            Private _ObjectTypeId As Enumerations.ObjectType

            ''' <summary>
            ''' The parameters are taken in the order start, end, id, type. GetList receives the id
            ''' first and reorders the values when it builds this object, so keep both orders in
            ''' step when changing either one.
            ''' </summary>
            Public Sub New(
                ByVal startDate As Date,
                ByVal endDate As Date,
                ByVal accountId As Integer,
                ByVal ObjectTypeId As Enumerations.ObjectType)

                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
                _ObjectTypeId = ObjectTypeId

            End Sub

        End Class

        Friend Shared Function GetList(accountId As Integer, startDate As Date, endDate As Date, ObjectTypeId As Enumerations.ObjectType) As TimeSheetLineInfoList
            Return DataPortal.Fetch(Of TimeSheetLineInfoList)(New JobTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId))
        End Function

        ''' <summary>
        ''' Csla routes the fetch here because the criteria argument is of type
        ''' JobTransactionViewCriteria.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)
            ' Add is refused while the list is read-only, so the list is unlocked for filling and
            ' locked again after the loop.
            Me.IsReadOnly = False
            ' ListChanged events are switched off during loading so that bound controls are not
            ' notified once per added row. They are switched back on at the end.
            RaiseListChangedEvents = False

            ' The connection is obtained for the Platform connection type and released when this
            ' Using block ends.
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getTimesheetHistoryLines]"

                    ' The id is sent as a generic @Id. TimesheetHistory passes its own Id here,
                    ' together with the ObjectType that accompanies it.
                    cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)

                    ' When the procedure returns no rows, the loop never runs and the list stays
                    ' empty.
                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While sdr.Read
                            Me.Add(TimeSheetLineInfo.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
