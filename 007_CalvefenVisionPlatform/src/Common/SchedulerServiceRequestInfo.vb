' Read-only snapshot of one service request row for the scheduler, filled from a data reader
' through the CSLA child data portal. GetObject lets DataPortal.FetchChild create the instance and
' run Child_Fetch on the reader's current row. Most descriptive fields are stored as single
' display strings made from code and description columns. HasAppointment is the only value that
' changes after loading, through UpdateHasAppointment, called by SchedulerServiceRequestInfoList.
' Through IAppointmentType the request looks like a generic appointment source: its request number
' is the Code and JobId is always 0.
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerServiceRequestInfo
        Inherits CalvefenReadOnlyBase(Of SchedulerServiceRequestInfo)
        Implements IAppointmentType

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _ServiceRequestNumber As String
        Public ReadOnly Property ServiceRequestNumber As String
            Get
                Return _ServiceRequestNumber
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Private _Customer As String
        Public ReadOnly Property Customer As String
            Get
                Return _Customer
            End Get
        End Property

        Private _Priority As String
        Public ReadOnly Property Priority As String
            Get
                Return _Priority
            End Get
        End Property

        Private _Status As String
        Public ReadOnly Property Status As String
            Get
                Return _Status
            End Get
        End Property

        Private _RequestType As String
        Public ReadOnly Property RequestType As String
            Get
                Return _RequestType
            End Get
        End Property

        Private _Department As String
        Public ReadOnly Property Department As String
            Get
                Return _Department
            End Get
        End Property

        Private _Area As String
        Public ReadOnly Property Area As String
            Get
                Return _Area
            End Get
        End Property

        Private _Group As String
        Public ReadOnly Property [Group] As String
            Get
                Return _Group
            End Get
        End Property

        Private _Model As String
        Public ReadOnly Property Model As String
            Get
                Return _Model
            End Get
        End Property

        Private _HasAppointment As Boolean
        Public ReadOnly Property HasAppointment As Boolean
            Get
                Return _HasAppointment
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Changes only the in-memory flag; the list decides whether to call it, and no database
        ''' row is written here.
        ''' </summary>
        Friend Sub UpdateHasAppointment(value As Boolean)

            _HasAppointment = value

        End Sub

#End Region

#Region "Interface implementation"

        ''' <summary>
        ''' Nothing converts to 0 for Integer, so a service request never reports a job id.
        ''' </summary>
        Private ReadOnly Property JobId As Integer Implements IAppointmentType.JobId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The request's own Id acts as the service request id of the appointment source.
        ''' </summary>
        Private ReadOnly Property ServiceRequestId As Integer Implements IAppointmentType.ServiceRequestId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Code maps to the request number, not to any code column, so scheduler displays show the
        ''' number.
        ''' </summary>
        Private ReadOnly Property Code As String Implements IAppointmentType.Code
            Get
                Return ServiceRequestNumber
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

        ''' <summary>
        ''' The reader must already be on the row to read; this call does not advance it.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SchedulerServiceRequestInfo

            Return DataPortal.FetchChild(Of SchedulerServiceRequestInfo)(edr)

        End Function

        ''' <summary>
        ''' Expects ServiceRequestId, ServiceRequestNumber, Description, HasAppointment and a
        ''' code/description pair for each combined field; a missing column fails the whole fetch.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr

                _Id = .GetInteger("ServiceRequestId")
                _ServiceRequestNumber = .GetString("ServiceRequestNumber")
                _Description = .GetString("Description")
                ' Customer, Priority, Status, RequestType, Department, Area, Group and Model are
                ' each built from a code column and a name or description column by the same
                ' formatter, so all of them read the same way.
                _Customer = CommonCommands.FormatCodeAndDescription(.GetString("CustomerCode"), .GetString("CustomerName"))
                _Priority = CommonCommands.FormatCodeAndDescription(.GetString("PriorityCode"), .GetString("PriorityDescription"))
                _Status = CommonCommands.FormatCodeAndDescription(.GetString("StatusCode"), .GetString("StatusDescription"))
                _RequestType = CommonCommands.FormatCodeAndDescription(.GetString("RequestTypeCode"), .GetString("RequestTypeDescription"))
                _Department = CommonCommands.FormatCodeAndDescription(.GetString("DepartmentCode"), .GetString("DepartmentDescription"))
                _Area = CommonCommands.FormatCodeAndDescription(.GetString("AreaCode"), .GetString("AreaDescription"))
                _Group = CommonCommands.FormatCodeAndDescription(.GetString("GroupCode"), .GetString("GroupDescription"))
                _Model = CommonCommands.FormatCodeAndDescription(.GetString("ModelCode"), .GetString("ModelDescription"))
                _HasAppointment = .GetBoolean("HasAppointment")


            End With

        End Sub

#End Region

    End Class

End Namespace
