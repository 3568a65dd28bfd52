' Defines a CSLA business object for a recurring schedule: a code, a description, active and
' charge flags, and a recurrence rule (daily, weekly, monthly or yearly, with an interval and
' type-specific options) that is read from and saved to the schedule table. A single stored
' frequency type drives the rest. The public Boolean and per-type interval properties read and
' write the shared private fields only while their own type is selected. CanWriteProperty applies
' the same tests, and OnPropertyChanged resets the interval when the type changes. Objects come
' from DataPortal_Create with defaults or from DataPortal_Fetch by id, and Insert and Update both
' go through DoInsertUpdate to one merge procedure. GetNextActivationDate computes the next date
' after a given one from the stored rule.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Security

Namespace Common

    ''' <summary>
    ''' Serializable so the CSLA data portal can move instances between tiers.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Schedule
        Inherits CalvefenBusinessBase(Of Schedule)

#Region " Types "

        ''' <summary>
        ''' Values are saved as integers in the FrequencyType column and read back with GetInteger,
        ''' so renumbering members would change the meaning of stored rows.
        ''' </summary>
        Public Enum FrequencyTypes
            Daily = 1
            Weekly = 2
            Monthly = 3
            Yearly = 4
        End Enum

        ''' <summary>
        ''' Numbered from Monday=1 to Sunday=7, unlike DayOfWeek where Sunday is 0. GetNextWeekly
        ''' maps between the two with Mod 7, so Sunday's 7 becomes 0 and every other value matches
        ''' as it is.
        ''' </summary>
        Public Enum WeekDayNameChoice
            Monday = 1
            Tuesday = 2
            Wednesday = 3
            Thursday = 4
            Friday = 5
            Saturday = 6
            Sunday = 7
        End Enum

        ''' <summary>
        ''' DayOfTheMonth enables FrequencyMonthlyDay, and Other enables FrequencyMonthlyInterval
        ''' and FrequencyMonthlyWeekDay; the getters and CanWriteProperty test this value.
        ''' </summary>
        Public Enum MonthlyFrequencySubTypeChoice
            DayOfTheMonth = 1
            Other = 2
        End Enum

        Public Enum FrequencyMonthSubInterval
            First = 1
            Second = 2
            Third = 3
            Fourth = 4
            Last = 5
        End Enum

        Public Enum MonthWeekDayChoice
            Monday = 1
            Tuesday = 2
            Wednesday = 3
            Thursday = 4
            Friday = 5
            Saturday = 6
            Sunday = 7
            Day = 8
            WeekDay = 9
            WeekendDay = 10
        End Enum

#End Region

#Region " Members "

        ''' <summary>
        ''' Registered CSLA property definitions that hold every value. Create, fetch and save fill
        ''' them with LoadProperty, and the public setters use SetProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _ChargeImmediatelyProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ChargeImmediately)
        Private Shared ReadOnly _FrequencyTypeProperty As PropertyInfo(Of FrequencyTypes) = _
            RegisterProperty(Of FrequencyTypes)(Function(c) c.FrequencyType)
        ''' <summary>
        ''' One stored interval shared by the four per-type interval properties. Whether it counts
        ''' days, weeks, months or years depends on FrequencyType.
        ''' </summary>
        Private Shared ReadOnly _FrequencyIntervalProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.FrequencyInterval)
        Private Shared ReadOnly _FrequencyWeekDayProperty As PropertyInfo(Of WeekDayNameChoice) = _
            RegisterProperty(Of WeekDayNameChoice)(Function(c) c.FrequencyWeekDay)
        Private Shared ReadOnly _FrequencyMonthlyOnTypeProperty As PropertyInfo(Of MonthlyFrequencySubTypeChoice) = _
            RegisterProperty(Of MonthlyFrequencySubTypeChoice)(Function(c) c.FrequencyMonthlyOnType)
        Private Shared ReadOnly _FrequencyMonthlyDayProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.FrequencyMonthlyDay)
        Private Shared ReadOnly _FrequencyMonthlyIntervalProperty As PropertyInfo(Of FrequencyMonthSubInterval) = _
            RegisterProperty(Of FrequencyMonthSubInterval)(Function(c) c.FrequencyMonthlyInterval)
        Private Shared ReadOnly _FrequencyMonthlyWeekDayProperty As PropertyInfo(Of MonthWeekDayChoice) = _
            RegisterProperty(Of MonthWeekDayChoice)(Function(c) c.FrequencyMonthlyWeekDay)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers. It is set only by LoadProperty in DataPortal_Create, in
        ''' DataPortal_Fetch and after the merge procedure returns the key.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Public Property ChargeImmediately() As Boolean
            Get
                Return GetProperty(_ChargeImmediatelyProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ChargeImmediatelyProperty, value)
            End Set
        End Property

#Region " Frequency "

        ''' <summary>
        ''' Private so callers choose the type through the four Boolean properties below, which act
        ''' as a radio group over this one value.
        ''' </summary>
        Private Property FrequencyType() As FrequencyTypes
            Get
                Return GetProperty(_FrequencyTypeProperty)
            End Get
            Set(ByVal value As FrequencyTypes)
                SetProperty(_FrequencyTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Each Boolean setter ignores False, so clearing one option in a radio-style group never
        ''' leaves the type unset. Only setting another option to True changes it.
        ''' </summary>
        Public Property FrequencyDaily() As Boolean
            Get
                Return FrequencyType = FrequencyTypes.Daily
            End Get
            Set(ByVal value As Boolean)
                If value Then FrequencyType = FrequencyTypes.Daily
            End Set
        End Property

        Public Property FrequencyWeekly() As Boolean
            Get
                Return FrequencyType = FrequencyTypes.Weekly
            End Get
            Set(ByVal value As Boolean)
                If value Then FrequencyType = FrequencyTypes.Weekly
            End Set
        End Property

        Public Property FrequencyMonthly() As Boolean
            Get
                Return FrequencyType = FrequencyTypes.Monthly
            End Get
            Set(ByVal value As Boolean)
                If value Then FrequencyType = FrequencyTypes.Monthly
            End Set
        End Property

        Public Property FrequencyYearly() As Boolean
            Get
                Return FrequencyType = FrequencyTypes.Yearly
            End Get
            Set(ByVal value As Boolean)
                If value Then FrequencyType = FrequencyTypes.Yearly
            End Set
        End Property

        <Range(1, 1000)> _
        Private Property FrequencyInterval() As Integer
            Get
                Return GetProperty(_FrequencyIntervalProperty)
            End Get
            Set(value As Integer)
                SetProperty(_FrequencyIntervalProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reads 1 and ignores writes unless Daily is selected, so inactive interval inputs show 1
        ''' while the shared value belongs to the selected type. For example, a Weekly schedule with
        ''' an interval of 3 reads 3 through FrequencyIntervalWeekly and 1 through this property.
        ''' </summary>
        <Range(1, 1000)> _
        Public Property FrequencyIntervalDaily() As Integer
            Get
                If FrequencyType = FrequencyTypes.Daily Then
                    Return FrequencyInterval
                Else
                    Return 1
                End If
            End Get
            Set(value As Integer)
                If FrequencyType = FrequencyTypes.Daily Then
                    FrequencyInterval = value
                End If
            End Set
        End Property

        <Range(1, 1000)> _
        Public Property FrequencyIntervalWeekly() As Integer
            Get
                If FrequencyType = FrequencyTypes.Weekly Then
                    Return FrequencyInterval
                Else
                    Return 1
                End If
            End Get
            Set(value As Integer)
                If FrequencyType = FrequencyTypes.Weekly Then
                    FrequencyInterval = value
                End If
            End Set
        End Property

        <Range(1, 1000)> _
        Public Property FrequencyIntervalMonthly() As Integer
            Get
                If FrequencyType = FrequencyTypes.Monthly Then
                    Return FrequencyInterval
                Else
                    Return 1
                End If
            End Get
            Set(value As Integer)
                If FrequencyType = FrequencyTypes.Monthly Then
                    FrequencyInterval = value
                End If
            End Set
        End Property

        <Range(1, 1000)> _
        Public Property FrequencyIntervalYearly() As Integer
            Get
                If FrequencyType = FrequencyTypes.Yearly Then
                    Return FrequencyInterval
                Else
                    Return 1
                End If
            End Get
            Set(value As Integer)
                If FrequencyType = FrequencyTypes.Yearly Then
                    FrequencyInterval = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads Monday and drops writes unless the type is Weekly. DoInsertUpdate reads this
        ''' getter, so non-weekly schedules are saved with Monday.
        ''' </summary>
        Public Property FrequencyWeekDay() As WeekDayNameChoice
            Get
                If FrequencyType = FrequencyTypes.Weekly Then
                    Return GetProperty(_FrequencyWeekDayProperty)
                Else
                    Return WeekDayNameChoice.Monday
                End If
            End Get
            Set(value As WeekDayNameChoice)
                If FrequencyType = FrequencyTypes.Weekly Then
                    SetProperty(_FrequencyWeekDayProperty, value)
                End If
            End Set
        End Property

        Private Property FrequencyMonthlyOnType() As MonthlyFrequencySubTypeChoice
            Get
                Return GetProperty(_FrequencyMonthlyOnTypeProperty)
            End Get
            Set(value As MonthlyFrequencySubTypeChoice)
                SetProperty(_FrequencyMonthlyOnTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The getter requires a Monthly type but the setter does not. A sub-type chosen while
        ''' another frequency is selected is therefore stored, and it shows once Monthly is chosen.
        ''' </summary>
        Public Property MonthlyFrequencySubTypeDay() As Boolean
            Get
                If FrequencyType = FrequencyTypes.Monthly Then
                    Return FrequencyMonthlyOnType = MonthlyFrequencySubTypeChoice.DayOfTheMonth
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If value Then
                    FrequencyMonthlyOnType = MonthlyFrequencySubTypeChoice.DayOfTheMonth
                End If
            End Set
        End Property

        Public Property MonthlyFrequencySubTypeOther() As Boolean
            Get
                If FrequencyType = FrequencyTypes.Monthly Then
                    Return FrequencyMonthlyOnType = MonthlyFrequencySubTypeChoice.Other
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If value Then
                    FrequencyMonthlyOnType = MonthlyFrequencySubTypeChoice.Other
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gated by MonthlyFrequencySubTypeDay, which is False unless the type is Monthly. Any
        ''' other schedule therefore reads, and saves, 1 here.
        ''' </summary>
        <Range(1, 31)> _
        Public Property FrequencyMonthlyDay() As Integer
            Get
                If MonthlyFrequencySubTypeDay Then
                    Return GetProperty(_FrequencyMonthlyDayProperty)
                Else
                    Return 1
                End If
            End Get
            Set(value As Integer)
                If MonthlyFrequencySubTypeDay Then
                    SetProperty(_FrequencyMonthlyDayProperty, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other gated setters, a write made while the sub-type is not Other stores
        ''' First instead of being dropped. In that state the getter returns Nothing, which for this
        ''' enum is the value zero, and DoInsertUpdate sends that value.
        ''' </summary>
        Public Property FrequencyMonthlyInterval() As FrequencyMonthSubInterval
            Get
                If MonthlyFrequencySubTypeOther Then
                    Return GetProperty(_FrequencyMonthlyIntervalProperty)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As FrequencyMonthSubInterval)
                If MonthlyFrequencySubTypeOther Then
                    SetProperty(_FrequencyMonthlyIntervalProperty, value)
                Else ' reset to default value
                    SetProperty(_FrequencyMonthlyIntervalProperty, FrequencyMonthSubInterval.First)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Follows the same pattern as FrequencyMonthlyInterval: an off-state write stores Monday,
        ''' and the getter returns the enum value zero.
        ''' </summary>
        Public Property FrequencyMonthlyWeekDay() As MonthWeekDayChoice
            Get
                If MonthlyFrequencySubTypeOther Then
                    Return GetProperty(_FrequencyMonthlyWeekDayProperty)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As MonthWeekDayChoice)
                If MonthlyFrequencySubTypeOther Then
                    SetProperty(_FrequencyMonthlyWeekDayProperty, value)
                Else ' reset to default value
                    SetProperty(_FrequencyMonthlyWeekDayProperty, MonthWeekDayChoice.Monday)
                End If
            End Set
        End Property

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so instances come only from the data portal methods and factories in this class.
        ''' </summary>
        Private Sub New()
            ' preventing freedom of choice
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Resolves a code to its ScheduleId with a scalar query, then loads through the GetObject
        ''' overload that takes the id. A code with no matching row yields no id and raises
        ''' DoesNotExistException.
        ''' </summary>
        Public Shared Function GetObject(code As String) As Schedule

            ' The code travels as the @Code parameter. Only fixed column and table names are
            ' formatted into the SQL text.
            Dim id = ScalarCommand.Execute(Of Integer?)( _
                String.Format( _
                    "SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", _
                    "ScheduleId", _
                    TABLE_NAME, _
                    "Code"), _
                "@Code", code)

            If id IsNot Nothing Then
                Return GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(Schedule))
            End If

        End Function

        ''' <summary>
        ''' The defaults make a new schedule active, charged immediately and daily every 1 day, and
        ''' give the weekly and monthly options Monday, day 1, First and Monday. LoadProperty sets
        ''' values without raising change notification, so OnPropertyChanged does not reset the
        ''' interval during creation.
        ''' </summary>
        Protected Sub DataPortal_Create()

            ' set default values
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_ChargeImmediatelyProperty, True)

            LoadProperty(_FrequencyTypeProperty, FrequencyTypes.Daily)
            LoadProperty(_FrequencyIntervalProperty, 1)
            LoadProperty(_FrequencyWeekDayProperty, WeekDayNameChoice.Monday)
            LoadProperty(_FrequencyMonthlyOnTypeProperty, MonthlyFrequencySubTypeChoice.DayOfTheMonth)
            LoadProperty(_FrequencyMonthlyDayProperty, 1)
            LoadProperty(_FrequencyMonthlyIntervalProperty, FrequencyMonthSubInterval.First)
            LoadProperty(_FrequencyMonthlyWeekDayProperty, MonthWeekDayChoice.Monday)


            ' call the base class to ensure the object is marked as new
            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Loads the single row for criteria.Value. Enum properties are filled from integer
        ''' columns, and the audit fields are assigned directly because they are not registered
        ''' properties here. An id with no row raises DoesNotExistException.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Schedule, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _
                        String.Format( _
                            "SELECT * FROM {0} WHERE {1} = @ScheduleId", _
                            TABLE_NAME, _
                            "ScheduleId")
                    cmd.Parameters.AddWithValue("@ScheduleId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())

                        If dr.Read() Then

                            With dr
                                LoadProperty(_IdProperty, .GetInteger("ScheduleId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_ChargeImmediatelyProperty, .GetBoolean("ChargeImmediate"))
                                LoadProperty(_FrequencyTypeProperty, .GetInteger("FrequencyType"))
                                LoadProperty(_FrequencyIntervalProperty, .GetInteger("FrequencyInterval"))
                                LoadProperty(_FrequencyWeekDayProperty, .GetInteger("FrequencyWeekDay"))
                                LoadProperty(_FrequencyMonthlyOnTypeProperty, .GetInteger("FrequencyMonthlyOnType"))
                                LoadProperty(_FrequencyMonthlyDayProperty, .GetInteger("FrequencyMonthlyDay"))
                                LoadProperty(_FrequencyMonthlyIntervalProperty, .GetInteger("FrequencyMonthlyInterval"))
                                LoadProperty(_FrequencyMonthlyWeekDayProperty, .GetInteger("FrequencyMonthlyWeekDay"))
                                _createdBy = .GetString("CreatedBy")
                                _creationDateTime = .GetDateTime("CreatedOn")
                                _lastModifiedBy = .GetString("LastModifiedBy")
                                _lastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With

                        Else

                            Throw New DoesNotExistException(GetType(Schedule))

                        End If

                    End Using

                End Using
            End Using

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate because one merge procedure handles both. Each
        ''' runs inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()

            DoInsertUpdate()

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()

            DoInsertUpdate()

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Schedule, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The log entry is written before the delete procedure runs, within the same
                ' transaction scope as the delete.
                ApplicationLog.WriteEntry(criteria.Value, GetType(Schedule), Enumerations.ApplicationLogAction.Delete)

                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteSchedule]"

                    cmd.Parameters.AddWithValue("@ScheduleId", criteria.Value)

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Sends every field to the merge procedure. The private type, interval and sub-type go in
        ''' as stored. The week-day and monthly detail parameters go through the gated public
        ''' getters, so options that belong to an unselected type are saved as their default values.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeSchedule]"

                    With cmd
                        ' Input-output, so the key chosen by the procedure for a new row comes
                        ' back and is loaded into Id after execution.
                        .Parameters.AddWithValue("@ScheduleId", Id).Direction =
                            ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@Code", Code)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@IsActive", Active)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        ' Also input-output: the timestamp the procedure returns, not the local
                        ' clock value sent, becomes the last-modified time.
                        .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now).Direction =
                            ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        .Parameters.AddWithValue("@ChargeImmediate", ChargeImmediately)
                        .Parameters.AddWithValue("@FrequencyType", FrequencyType)
                        .Parameters.AddWithValue("@FrequencyInterval", FrequencyInterval)
                        .Parameters.AddWithValue("@FrequencyWeekDay", FrequencyWeekDay)
                        .Parameters.AddWithValue("@FrequencyMonthlyOnType", FrequencyMonthlyOnType)
                        .Parameters.AddWithValue("@FrequencyMonthlyDay", FrequencyMonthlyDay)
                        .Parameters.AddWithValue("@FrequencyMonthlyInterval", FrequencyMonthlyInterval)
                        .Parameters.AddWithValue("@FrequencyMonthlyWeekDay", FrequencyMonthlyWeekDay)

                        .ExecuteNonQuery()

                        LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@ScheduleId").Value))
                        _lastModifiedBy = Principal.CurrentPrincipal.UserName
                        _lastModifiedDateTime = Convert.ToDateTime(.Parameters("@LastModifiedOn").Value)
                        ' IsNew is still True during an insert at this point. The creation audit
                        ' fields then copy the modification values, and the log below records Add
                        ' rather than Edit.
                        If IsNew Then
                            _createdBy = _lastModifiedBy
                            _creationDateTime = _lastModifiedDateTime
                        End If
                    End With

                    ' Logged after the merge so the entry carries the key returned by the
                    ' procedure.
                    ApplicationLog.WriteEntry(Id, GetType(Schedule), If(IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Edit))

                End Using

            End Using

        End Sub

#End Region

#Region " Code "

        ''' <summary>
        ''' Changing FrequencyType through its setter puts the shared interval back to 1, so an
        ''' interval of 30 days does not become 30 months after switching to Monthly. The nested
        ''' SetProperty reports a change of FrequencyInterval, which fails this name test, so no
        ''' recursion follows.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)

            ' Reset the frequency interval to 1 if frequency type changed
            If (propertyName.Equals(_FrequencyTypeProperty.Name)) Then
                SetProperty(_FrequencyIntervalProperty, 1)
            End If

            ' Call base implementation so property changed event is raised
            MyBase.OnPropertyChanged(propertyName)

        End Sub

#Region " Next Date Calculations "

        ''' <summary>
        ''' Dispatches on the stored type. A value outside the four members falls through to
        ''' Nothing, which for DateTime is DateTime.MinValue.
        ''' </summary>
        Public Function GetNextActivationDate(LastDate As DateTime) As DateTime

            Select Case FrequencyType
                Case FrequencyTypes.Daily
                    Return GetNextDaily(LastDate)
                Case FrequencyTypes.Weekly
                    Return GetNextWeekly(LastDate)
                Case FrequencyTypes.Monthly
                    Return GetNextMonthly(LastDate)
                Case FrequencyTypes.Yearly
                    Return GetNextYearly(LastDate)
            End Select

            Return Nothing

        End Function

        ''' <summary>
        ''' Adds the interval in days and keeps the time of day. For example, interval 3 after a
        ''' Monday gives the Thursday.
        ''' </summary>
        Private Function GetNextDaily(LastDate As DateTime) As DateTime

            ' Return result
            Return LastDate.AddDays(FrequencyInterval)

        End Function

        ''' <summary>
        ''' Jumps the interval in whole weeks, then steps forward up to six days to land on
        ''' FrequencyWeekDay. For example, with LastDate on a Wednesday, interval 2 and weekday
        ''' Friday, 14 days gives a Wednesday, then Thursday, then Friday: 16 days in all. The
        ''' result is never earlier than interval × 7 days after LastDate.
        ''' </summary>
        Private Function GetNextWeekly(LastDate As DateTime) As DateTime

            ' Prepare result
            Dim Result As DateTime = LastDate.AddDays(FrequencyInterval * 7)

            ' Keep adding days until we reach the configured weekday name
            Do Until CInt(Result.DayOfWeek) = CInt(FrequencyWeekDay) Mod 7
                Result = Result.AddDays(1)
            Loop

            ' Return result
            Return Result

        End Function

        ''' <summary>
        ''' Adds whole months only. AddMonths clamps to the target month's last day, so the 31st
        ''' plus one month into a 30-day month gives the 30th. The monthly day and week-day options
        ''' take no part in this calculation.
        ''' </summary>
        Private Function GetNextMonthly(LastDate As DateTime) As DateTime

            ' Return result
            Return LastDate.AddMonths(FrequencyInterval)

        End Function

        ''' <summary>
        ''' AddYears moves February 29 to February 28 when the target year is not a leap year.
        ''' </summary>
        Private Function GetNextYearly(LastDate As DateTime) As DateTime

            ' Return result
            Return LastDate.AddYears(FrequencyInterval)

        End Function

#End Region

        ''' <summary>
        ''' Mirrors the gating in the property getters and setters, so bound inputs for an
        ''' unselected type, or an unselected monthly sub-type, are read-only. Every other name
        ''' defers to the base permission check. Per-type interval and Boolean names are compared as
        ''' literal strings, and the rest by registered property names.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Let's make sure the daily/weekly/monthly frequency interval applies
            If propertyName = "FrequencyIntervalDaily" And Not FrequencyDaily Then
                Return False
            ElseIf propertyName = "FrequencyIntervalWeekly" And Not FrequencyWeekly Then
                Return False
            ElseIf propertyName = _FrequencyWeekDayProperty.Name And Not FrequencyWeekly Then
                Return False
            ElseIf propertyName = "FrequencyIntervalMonthly" And Not FrequencyMonthly Then
                Return False
            ElseIf propertyName = "MonthlyFrequencySubTypeDay" And Not FrequencyMonthly Then
                Return False
            ElseIf propertyName = "MonthlyFrequencySubTypeOther" And Not FrequencyMonthly Then
                Return False
            ElseIf propertyName = _FrequencyMonthlyDayProperty.Name And (Not FrequencyMonthly Or Not MonthlyFrequencySubTypeDay) Then
                Return False
            ElseIf propertyName = _FrequencyMonthlyIntervalProperty.Name And (Not FrequencyMonthly Or Not MonthlyFrequencySubTypeOther) Then
                Return False
            ElseIf propertyName = _FrequencyMonthlyWeekDayProperty.Name And (Not FrequencyMonthly Or Not MonthlyFrequencySubTypeOther) Then
                Return False
            ElseIf propertyName = "FrequencyIntervalYearly" And Not FrequencyYearly Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Keeps the base rules, then adds a duplicate-code rule over the Code column of
        ''' TABLE_NAME, also passing the ScheduleId column name; 5 is the rule priority.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Prevent duplicate codes
            ValidationRules.AddRule( _
                AddressOf NoDuplicatesAllowed, _
                     New NoDuplicatesAllowedArgs( _
                         _CodeProperty, TABLE_NAME, "Code", "ScheduleId"), 5)

        End Sub

#End Region

        ''' <summary>
        ''' Used in the SQL built by GetObject and DataPortal_Fetch and by the duplicate-code rule.
        ''' It is Protected Friend so other code in the assembly can reach it.
        ''' </summary>
        Protected Friend Const TABLE_NAME As String = "[cm].[Schedule]"

    End Class

End Namespace
