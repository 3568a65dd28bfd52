Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    ''' <summary>
    ''' Read-only snapshot of one schedule ([cm].[Schedule]) that works out when it next falls due.
    ''' A lookup that finds no row still returns an object, with IsValid False.
    ''' </summary>
    <Serializable()> _
    Public Class ScheduleDetailInfo
        Inherits CalvefenReadOnlyBase(Of ScheduleDetailInfo)

        Private _Id As Integer
        Private _Active As Boolean
        Private _ChargeImmediately As Boolean
        Private _FrequencyType As Schedule.FrequencyTypes
        Private _FrequencyInterval As Integer
        Private _FrequencyWeekDay As Schedule.WeekDayNameChoice
        Private _isValid As Boolean = False

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' The date the schedule next falls due after lastDate. From the start date (isStart) a
        ''' schedule that charges immediately is due on that date itself. Weekly schedules move on
        ''' to the chosen weekday after the whole weeks; a date past the calendar gives MaxValue.
        ''' </summary>
        Public Function GetNextDueDate(lastDate As Date, isStart As Boolean) As Date
            If isStart AndAlso _ChargeImmediately Then Return lastDate
            Try
                Select Case _FrequencyType
                    Case Schedule.FrequencyTypes.Daily
                        Return lastDate.AddDays(_FrequencyInterval)
                    Case Schedule.FrequencyTypes.Weekly
                        Dim result As Date = lastDate.AddDays(_FrequencyInterval * 7)
                        Do Until CInt(result.DayOfWeek) = CInt(_FrequencyWeekDay) Mod 7
                            result = result.AddDays(1)
                        Loop
                        Return result
                    Case Schedule.FrequencyTypes.Monthly
                        Return lastDate.AddMonths(_FrequencyInterval)
                    Case Schedule.FrequencyTypes.Yearly
                        Return lastDate.AddYears(_FrequencyInterval)
                End Select
            Catch ex As ArgumentOutOfRangeException
                Return Date.MaxValue
            End Try
            Return Nothing
        End Function

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(id As Integer) As ScheduleDetailInfo
            Return DataPortal.FetchChild(Of ScheduleDetailInfo)(id)
        End Function

        Private Sub Child_Fetch(id As Integer)
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ScheduleId", Schedule.TABLE_NAME, "ScheduleId")
                    cmd.Parameters.AddWithValue("@ScheduleId", id)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read Then
                            _isValid = True
                            _Id = dr.GetInteger("ScheduleId")
                            _Active = dr.GetBoolean("IsActive")
                            _ChargeImmediately = dr.GetBoolean("ChargeImmediate")
                            _FrequencyType = CType(dr.GetInteger("FrequencyType"), Schedule.FrequencyTypes)
                            _FrequencyInterval = dr.GetInteger("FrequencyInterval")
                            _FrequencyWeekDay = CType(dr.GetInteger("FrequencyWeekDay"), Schedule.WeekDayNameChoice)
                        End If
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
