' Read-only snapshot of one job row for the scheduler, filled from a data reader through the CSLA
' child data portal. GetObject asks DataPortal.FetchChild to create the instance, which then runs
' Child_Fetch to copy the columns into private fields. Only HasAppointment can change after
' loading, through UpdateHasAppointment, which the job list calls. Through IAppointmentType the
' job looks like a generic appointment source, with ServiceRequestId always 0.
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerJobInfo
        Inherits CalvefenReadOnlyBase(Of SchedulerJobInfo)
        Implements IAppointmentType

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Private _Group As String
        Public ReadOnly Property [Group] As String
            Get
                Return _Group
            End Get
        End Property

        Private _Customer As String
        Public ReadOnly Property Customer As String
            Get
                Return _Customer
            End Get
        End Property

        Private _Project As String
        Public ReadOnly Property Project As String
            Get
                Return _Project
            End Get
        End Property

        Private _HasAppointment As Boolean
        Public ReadOnly Property HasAppointment As Boolean
            Get
                Return _HasAppointment
            End Get
        End Property

        Private _StartDateProperty As Date?
        ''' <summary>
        ''' Date.MinValue and Date.MaxValue are treated as "no date" and come back as Nothing. A
        ''' stored Nothing also returns Nothing, because the comparisons yield Nothing and the If
        ''' takes the last branch.
        ''' </summary>
        Public ReadOnly Property StartDate As Date?
            Get
                Return If(_StartDateProperty = Date.MinValue OrElse _StartDateProperty = Date.MaxValue, Nothing, _StartDateProperty)
            End Get
        End Property

        Private _TargetCompletionDateProperty As Date?
        ''' <summary>
        ''' Same sentinel rule as StartDate: Date.MinValue or Date.MaxValue read as Nothing.
        ''' </summary>
        Public ReadOnly Property TargetCompletionDate As Date?
            Get
                Return If(_TargetCompletionDateProperty = Date.MinValue OrElse _TargetCompletionDateProperty = Date.MaxValue, Nothing, _TargetCompletionDateProperty)
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' The only change allowed after fetch; SchedulerJobInfoList calls it after checking the
        ''' database.
        ''' </summary>
        Friend Sub UpdateHasAppointment(value As Boolean)

            _HasAppointment = value

        End Sub

#End Region

#Region "Interface implementation"

        ''' <summary>
        ''' The job's own Id acts as the job id of the appointment source.
        ''' </summary>
        Private ReadOnly Property JobId As Integer Implements IAppointmentType.JobId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for Integer, so a job never reports a service request id.
        ''' </summary>
        Private ReadOnly Property ServiceRequestId As Integer Implements IAppointmentType.ServiceRequestId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property Code1 As String Implements IAppointmentType.Code
            Get
                Return Code
            End Get
        End Property

        Private ReadOnly Property Description1 As String Implements IAppointmentType.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property Customer1 As String Implements IAppointmentType.Customer
            Get
                Return Customer
            End Get
        End Property

        Private ReadOnly Property HasAppointment1 As Boolean Implements IAppointmentType.HasAppointment
            Get
                Return HasAppointment
            End Get
        End Property

#End Region

#Region "Constructors"

        Private Sub New()

            'Do not allow public access to constructors

        End Sub

#End Region

#Region "Provider Methods"

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As SchedulerJobInfo

            ' FetchChild creates the object through the private constructor and runs Child_Fetch
            ' with this reader; the reader must already be on the row to read.
            Return DataPortal.FetchChild(Of SchedulerJobInfo)(dr)

        End Function

        ''' <summary>
        ''' Reads only the current row and does not advance the reader; the list's loop calls Read.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)

            With dr

                _Id = .GetInteger("JobId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                ' Group, Customer and Project are each combined from a code column and a name or
                ' description column, so callers get a single display string.
                _Group = CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), .GetString("GroupDescription"))
                _Customer = CommonCommands.FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName"))
                _Project = CommonCommands.FormatCodeAndDescription(.GetString("ProjectCode"), .GetString("ProjectName"))
                _HasAppointment = .GetBoolean("HasAppointment")
                ' Nullable reads keep database nulls as Nothing; the date getters also hide the
                ' sentinel values.
                _StartDateProperty = .GetNullableDateTime("StartDate")
                _TargetCompletionDateProperty = .GetNullableDateTime("TargetCompletionDate")

            End With
        End Sub

#End Region

    End Class

End Namespace
