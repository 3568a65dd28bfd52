' Reads and writes a user's session-date defaults and exposes them alongside database-wide
' settings. UserDefaultInfo is a read-only object filled from the [cm].[UserDefaultsExpanded]
' table-valued function for the current principal, plus country codes from [cm].[SystemSettings];
' several of its properties run their own query each time they are read. UserDefaultManager hands
' out one shared manager whose CM property lazily builds a UserDefaultInfo through GetObject,
' which keeps a process-wide cached copy until a refresh helper reports it stale.
' UserSessionDateDefaults is the editable counterpart, loaded from the same function and saved one
' key at a time through a stored procedure. Its Save clears the manager's copy so the next read of
' CM goes back through GetObject.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions

Namespace Common

    ''' <summary>
    ''' Loads all users defaults into one data reader as they as the same for both PY and CM databases
    ''' </summary>
    <Serializable>
    Public NotInheritable Class UserDefaultInfo
        Inherits ReadOnlyBase(Of UserDefaultInfo)

#Region "Properties"


        ''' <summary>
        ''' Process-wide instance shared by every caller of GetCachedObject; it is cleared only by
        ''' InvalidateCache when the refresh helper reports it out of date.
        ''' </summary>
        Private Shared cachedObject As UserDefaultInfo = Nothing

        ''' <summary>
        ''' Time the defaults were read. DataPortal_Fetch overwrites it with the row's RetrieveDate,
        ''' and InvalidateCache passes it to the refresh helper under the key "UserCommonDefaults".
        ''' </summary>
        Private _retrievedOn As Date = Date.Now
        ''' <summary>
        ''' Held as plain fields rather than registered properties. DataPortal_Fetch assigns them
        ''' from integer text, so text that fails to parse becomes 0, which is OnOpen here and
        ''' WindowsDate below.
        ''' </summary>
        Private vPromptOption As UserSessionDateDefaults.PromptOption = UserSessionDateDefaults.PromptOption.OnOpen
        Private vDateMethod As UserSessionDateDefaults.SessionDateMethod = UserSessionDateDefaults.SessionDateMethod.WindowsDate

        Public ReadOnly Property ShowSessionDatePrompt As Boolean
            Get
                ' OnOpen always prompts and Never never does. SessionDateNotWindowsDate prompts
                ' only when a specific date is in use and it differs from today: a date three days
                ' ago with method SpecificDate gives True, while the same date with WindowsDate
                ' gives False. A value outside the three members falls through and returns the
                ' Boolean default, False.
                Select Case vPromptOption

                    Case UserSessionDateDefaults.PromptOption.OnOpen
                        Return True
                    Case UserSessionDateDefaults.PromptOption.SessionDateNotWindowsDate
                        'If user has selected specific date and it is not today.
                        Return ReadProperty(_SpecificDateProperty).Date <> Date.Today AndAlso _
                            vDateMethod = UserSessionDateDefaults.SessionDateMethod.SpecificDate

                    Case UserSessionDateDefaults.PromptOption.Never
                        Return False

                End Select
            End Get
        End Property


        ''' <summary>
        ''' Tells UserSessionDateDefaults.ResetOnLogOff whether to switch the saved method back to
        ''' WindowsDate at log off.
        ''' </summary>
        Private Shared ReadOnly _RevertSystemDateOnLogOffProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RevertSystemDateOnLogOff)
        Public ReadOnly Property RevertSystemDateOnLogOff() As Boolean
            Get
                Return GetProperty(_RevertSystemDateOnLogOffProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered against SystemDate but holds the stored specific date, which the SystemDate
        ''' getter returns only under the SpecificDate method.
        ''' </summary>
        Private Shared ReadOnly _SpecificDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.SystemDate)
        Public ReadOnly Property SystemDate() As Date
            Get
                ' Under WindowsDate the stored date is ignored and the date is worked out from
                ' [gl].[Period] on every read, so two reads either side of midnight can return
                ' different days.
                If vDateMethod = UserSessionDateDefaults.SessionDateMethod.WindowsDate Then
                    ' Windows date will either  today or nearest date to today when today is outside of any periods.  Set for each log on.
                    ' To ensure consistent dates are being used set here.
                    Return GetModifiedSystemDate()
                End If

                ' Modification to set the time to 00:00:00.
                Return GetProperty(_SpecificDateProperty).Date

            End Get
        End Property

        ''' <summary>
        ''' Default cannot be null  as some queries join onto currency table without a left/right.
        ''' </summary>
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.Currency)
        Public ReadOnly Property Currency() As CurrencyDetailInfo
            Get
                ' Loaded on first read rather than in DataPortal_Fetch; once the field exists,
                ' later reads return the same CurrencyDetailInfo without another lookup.
                If FieldManager.FieldExists(_CurrencyProperty) = False Then
                    LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetObject(1))
                End If
                Return GetProperty(_CurrencyProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastBatchNumberUsedProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LastBatchNumberUsed)
        Public ReadOnly Property LastBatchNumberUsed() As Integer
            Get
                ' Queried on every read, so the value reflects the latest stored setting. The
                ' property reports one less than the OptionValue stored under BATCH_NO, e.g. a
                ' stored 42 gives 41.
                Const SQL_BATCHNO As String = "SELECT {0} FROM {1} WHERE {2} = @BatchNo"
                Dim result As Integer = ScalarCommand.Execute(Of Integer)( _
                    String.Format(SQL_BATCHNO, _
                                  "OptionValue", _
                                  "[cm].[SystemSettings]", _
                                  "OptionKey"), _
                    "@BatchNo", "BATCH_NO")

                ' if batch number has not been used before then make previousBatchNumber = 0
                'Modification of stored procedures (pr_GetPreviousRMBatchNo,
                'pr_GetPreviousCPBatchNo) to use [cm].[SystemSettings] instead of [cm].[Defaults]
                'as a source of last entered batch no.;
                LoadProperty(_LastBatchNumberUsedProperty, result - 1)

                ' The field is reloaded just before this return, so it only ever holds the result
                ' of the most recent query.
                Return GetProperty(_LastBatchNumberUsedProperty)
            End Get
        End Property

        Private Shared ReadOnly _FinancialYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FinancialYear)
        Public ReadOnly Property FinancialYear() As Integer
            Get
                ' Takes the YearId of a period whose StartDate to EndDate range contains
                ' SystemDate, inclusive at both ends, choosing the highest YearId when more than
                ' one period matches. It is evaluated on each read, so it follows SystemDate,
                ' including the WindowsDate calculation.
                Const SQL_FinYear As String = "SELECT TOP 1 {0} FROM {1} " & _
                                        "WHERE {2} <= @SystemDate AND {3} >= @SystemDate " & _
                                        "ORDER BY {0} DESC"
                Dim result As Integer = ScalarCommand.Execute(Of Integer)( _
                            String.Format(SQL_FinYear, _
                                          "YearId", _
                                          "[gl].[Period]", _
                                          "StartDate", _
                                          "EndDate"), _
                            "SystemDate", SystemDate)

                LoadProperty(_FinancialYearProperty, result)

                Return GetProperty(_FinancialYearProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when DataPortal_Fetch could not resolve the physical country and
        ''' stored CountryInfo.NON; otherwise it returns the description in friendly form.
        ''' </summary>
        Public ReadOnly Property PhysicalCountry() As String
            Get
                'Added logic to cope with no physical country
                If PhysicalCountryDetails.Code = Primitive.CountryInfo.NON.Code Then
                    Return ""
                End If

                Return PhysicalCountryDetails.Description.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Country resolved from the DATABASE_COUNTRY system setting at fetch. TaxManagerEnabled,
        ''' DatabaseCountry and TaxInvoiceDetailsReqdMinValue all read through it, so they share
        ''' that one loaded value.
        ''' </summary>
        Private Shared ReadOnly _DatabaseCountryDetails As PropertyInfo(Of Primitive.CountryInfo) = RegisterProperty(Of Primitive.CountryInfo)(Function(c) c.CountryDetails)
        Public ReadOnly Property CountryDetails As Primitive.CountryInfo
            Get
                Return GetProperty(_DatabaseCountryDetails)
            End Get
        End Property
        Public ReadOnly Property TaxManagerEnabled() As Boolean
            Get
                Return CountryDetails.TaxManagerEnabled
            End Get
        End Property

        Public ReadOnly Property DatabaseCountry() As String
            Get
                Return CountryDetails.Code
            End Get
        End Property

        Public ReadOnly Property TaxInvoiceDetailsReqdMinValue As Decimal
            Get
                Return CountryDetails.TaxInvoiceDetailsReqdMinValue
            End Get
        End Property

        Private Shared ReadOnly _PhysicalCountryDetailsProperty As PropertyInfo(Of Primitive.CountryInfo) = RegisterProperty(Of Primitive.CountryInfo)(Function(c) c.PhysicalCountryDetails)
        ''' <summary>
        ''' This may return CountryInfo.NON if the physical country has not been entered yet
        ''' or cannot be determined.
        ''' </summary>
        Private ReadOnly Property PhysicalCountryDetails As Primitive.CountryInfo
            Get
                Return GetProperty(_PhysicalCountryDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Identify whether there are any reminders to be acted on by the user
        ''' </summary>
        ''' <remarks>True if there are reminders</remarks>
        Public ReadOnly Property RemindersActive As Boolean
            Get
                ' The query only tests whether a row exists. A reminder counts when it is due on
                ' or before the session date, is not complete, and is either unassigned (UserId
                ' NULL) or assigned to the current user.
                Dim remindersSql As String = String.Format("SELECT NULL " & _
                                                           "FROM {0} WITH (NOLOCK) " & _
                                                           "WHERE {1} <= @SystemDate " & _
                                                           "AND {2} = 0 " & _
                                                           "AND ({3} IS NULL OR {4} = @UserId)",
                                                           "[cm].[Reminder]",
                                                           "DueDate",
                                                           "IsComplete",
                                                           "UserId",
                                                           "UserId")

                ' Users without access to reminders get False without a query. For example, with
                ' SystemDate on 10 March the bound is 10 March 23:59:59, so a reminder due at
                ' 18:00 that day is found but one due on 11 March is not.
                If Reminder.CanAccess Then
                    ' Set the system date to just before midnight so that events on the same day are selected, but on the next day are ignored
                    Return ScalarCommand.RecordExists(remindersSql, New Dictionary(Of String, Object) _
                                                               From {{"@SystemDate", Me.SystemDate.AddDays(1).AddSeconds(-1)},
                                                                     {"@UserId", Principal.CurrentPrincipal.UserId}})
                Else
                    Return False
                End If

            End Get
        End Property

        ''' <summary>
        ''' Checks if a user has any unseen reminders
        ''' </summary>
        ''' <param name="ReminderDate">The time the user last saw the reminders screen.  If a reminder exists on or before this date,
        ''' the user has seen it.</param>
        Public Function NewRemindersAvailable(ReminderDate As Date) As Boolean
            'Query includes UserId
            'Takes passed reminder date & checks for any later contacts

            Dim remindersSql As String = String.Format("SELECT NULL " & _
                                                       "FROM {0} WITH (NOLOCK) " & _
                                                       "WHERE {1} <= @SystemDate " & _
                                                       "AND {2} = 0 " & _
                                                       "AND ({3} IS NULL OR {4} = @UserId) " & _
                                                       "AND {5} > @ReminderDate",
                                                       "[cm].[Reminder]",
                                                       "DueDate",
                                                       "IsComplete",
                                                       "UserId",
                                                       "UserId",
                                                       "LastModifiedOn")

            ' Uses the same filter as RemindersActive plus LastModifiedOn later than ReminderDate.
            ' A reminder changed after the user last looked counts as new even if it fell due
            ' earlier: with ReminderDate 09:00 and a reminder modified at 09:05, the result is
            ' True. Without reminder access the result is False and no query runs.
            If Reminder.CanAccess Then
                ' Set the system date to just before midnight so that events on the same day are selected, but on the next day are ignored
                Return ScalarCommand.RecordExists(remindersSql, New Dictionary(Of String, Object) _
                                                               From {{"@SystemDate", Me.SystemDate.AddDays(1).AddSeconds(-1)},
                                                                     {"@UserId", Principal.CurrentPrincipal.UserId},
                                                                     {"@ReminderDate", ReminderDate}})
            Else
                Return False
            End If

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Fetches only when nothing is cached; otherwise it returns the shared instance as it
        ''' stands. Staleness is checked only by callers that go through GetObject.
        ''' </summary>
        Friend Shared Function GetCachedObject() As UserDefaultInfo
            If cachedObject Is Nothing Then
                cachedObject = DataPortal.Fetch(Of UserDefaultInfo)
            End If

            Return cachedObject
        End Function

        ''' <summary>
        ''' Drops the cached copy only if the refresh helper says it is out of date, then returns
        ''' the cache, so repeated calls normally return the same instance.
        ''' </summary>
        Friend Shared Function GetObject() As UserDefaultInfo
            InvalidateCache()
            Return GetCachedObject()
        End Function

        ''' <summary>
        ''' Keeps the cached copy unless the refresh helper reports a change under
        ''' "UserCommonDefaults" since that copy's _retrievedOn.
        ''' </summary>
        Friend Shared Sub InvalidateCache(Optional ByVal Force As Boolean = False)
            If cachedObject IsNot Nothing AndAlso _
                Cache.CacheHelper.RefreshRequired("UserCommonDefaults", cachedObject._retrievedOn) Then
                cachedObject = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Reads at most one row for the current user. With no row, the Windows-date defaults apply
        ''' and the prompt shows on open. The country settings are read afterwards whether or not a
        ''' row was found.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    'Select from the table-valued function
                    cmd.CommandType = CommandType.Text
                    ' The user id is the function's only argument.
                    ' UserSessionDateDefaults.DataPortal_Create runs the same query, so both
                    ' objects parse the same columns.
                    cmd.CommandText = String.Format("SELECT * FROM {0}({1})", "[cm].[UserDefaultsExpanded]", "@UserId")
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Dim value As Integer
                        ' No saved defaults: the specific date is today and _retrievedOn is the
                        ' current time.
                        If dr.Read = False Then
                            LoadProperty(_SpecificDateProperty, DateTime.Today)
                            LoadProperty(_RevertSystemDateOnLogOffProperty, False)
                            vDateMethod = UserSessionDateDefaults.SessionDateMethod.WindowsDate
                            vPromptOption = UserSessionDateDefaults.PromptOption.OnOpen
                            _retrievedOn = Date.Now
                        Else
                            With dr
                                Dim DefaultDate As Date
                                ' Each column is read as text and parsed. A value that fails to
                                ' parse leaves the type default (Date.MinValue, False or 0)
                                ' instead of raising an error.
                                Date.TryParse(.GetString("SpecificDate"), DefaultDate)
                                LoadProperty(_SpecificDateProperty, DefaultDate)
                                Dim DefaultBool As Boolean
                                Boolean.TryParse(.GetString("RevertOnLogOff"), DefaultBool)
                                LoadProperty(_RevertSystemDateOnLogOffProperty, DefaultBool)

                                Integer.TryParse(.GetString("DateMethod"), value)
                                ' The parsed integer goes straight into the enum field, so its
                                ' value is not checked against the defined members.
                                vDateMethod = value
                                Integer.TryParse(.GetString("PromptOption"), value)
                                vPromptOption = value

                                ' Taken from the row rather than the local clock, so
                                ' InvalidateCache compares against the time the function reports.
                                _retrievedOn = .GetDateTime("RetrieveDate")
                            End With
                        End If

                        'Country details from the SystemSettings
                        Dim databaseCountryCode As String = ScalarCommand.Execute(Of String)( _
                                                            String.Format("SELECT {0} FROM {1} WHERE {2} = 'DATABASE_COUNTRY'", _
                                                                          "OptionValue", _
                                                                          "[cm].[SystemSettings]", _
                                                                          "OptionKey"))


                        ' Both country codes are read with separate scalar queries on the same
                        ' table, independent of the reader above.
                        Dim physicalCountryCode As String = ScalarCommand.Execute(Of String)( _
                                                            String.Format("SELECT {0} FROM {1} WHERE {2} = 'PHYSICAL_COUNTRY'", _
                                                                          "OptionValue", _
                                                                          "[cm].[SystemSettings]", _
                                                                          "OptionKey"))

                        'These are really static setings. There is no reason to read them every time
                        LoadProperty(_DatabaseCountryDetails, Primitive.CountryInfoList.GetObject(databaseCountryCode))

                        ' A physical country code that CountryInfoList cannot resolve raises
                        ' InvalidOperationException, which is turned into CountryInfo.NON;
                        ' PhysicalCountry then returns an empty string. The database country
                        ' lookup above has no such handler, so a failure there leaves the fetch.
                        Try 'Added logic to cope with no physical country
                            LoadProperty(_PhysicalCountryDetailsProperty, Primitive.CountryInfoList.GetObject(physicalCountryCode))
                        Catch ex As InvalidOperationException 'Cannot parse physicalCountryCode to member
                            LoadProperty(_PhysicalCountryDetailsProperty, Primitive.CountryInfo.NON)
                        End Try

                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Chooses the date used by the WindowsDate method. It returns today when today lies inside
        ''' a period; otherwise the start of the next period after today; otherwise the end of the
        ''' latest period already ended; otherwise today. For example, on 15 April, with one period
        ''' ending 31 March and the next starting 1 May, it returns 1 May.
        ''' </summary>
        Private Function GetModifiedSystemDate() As Date
            ' Any PeriodId above zero counts as today being inside a period.
            If ScalarCommand.Execute(Of Integer)("SELECT TOP 1 PeriodId FROM [gl].[Period] WHERE [StartDate] <= @DateToCheck AND [EndDate] >= @DateToCheck ORDER BY [StartDate] asc", "@DateToCheck", Date.Today) > 0 Then
                'Default date should be today.
                Return Date.Today
            End If

            ' Otherwise, default should be first date not in a period:
            Dim datetimeValue As Date? = ScalarCommand.Execute(Of Date?)("SELECT TOP 1 StartDate FROM [gl].[Period] WHERE [StartDate] > @DateToCheck ORDER BY [StartDate] ASC", "@DateToCheck", Date.Today)

            If datetimeValue IsNot Nothing Then
                Return datetimeValue.Value
            End If

            ' or last period end date

            datetimeValue = ScalarCommand.Execute(Of Date?)("SELECT TOP 1 EndDate FROM [gl].[Period] WHERE [EndDate] < GETDATE() ORDER BY [EndDate] DESC", "@DateToCheck", Date.Today)
            If datetimeValue IsNot Nothing Then
                Return datetimeValue.Value
            End If

            ' Reached when neither lookup returns a date.
            Return Date.Today
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Quick Access to users defaults
    ''' </summary>

    Public NotInheritable Class UserDefaultManager
        ''' <summary>
        ''' Single shared manager created on the first call to GetManager and then kept, so its CM
        ''' copy lasts until Invalidate is called.
        ''' </summary>
        Shared _instance As UserDefaultManager
        Public Sub New()
        End Sub
        ''' <summary>
        ''' True once EnableCloudMode has run; nothing in this class sets it back to False.
        ''' </summary>
        Public Shared ReadOnly Property CloudMode As Boolean
            Get
                Return _CloudMode
            End Get
        End Property
        Private Shared _CloudMode As Boolean = False

        Public Shared Function GetManager() As UserDefaultManager
            If _instance Is Nothing Then
                _instance = New UserDefaultManager
            End If

            Return _instance
        End Function

        ''' <summary>
        ''' This manager's reference to the defaults; Invalidate clears it, and the next CM read
        ''' rebuilds it.
        ''' </summary>
        Private _CMUserDefaults As UserDefaultInfo = Nothing
        ''' <summary>
        ''' Returns all defaults available to the current user for currently connected CM database.
        ''' </summary>
        Public ReadOnly Property CM() As UserDefaultInfo
            Get
                ' Rebuilds through GetObject, so after Invalidate the shared cached instance can
                ' still come back unless the refresh helper reports it stale.
                If _CMUserDefaults Is Nothing Then
                    _CMUserDefaults = UserDefaultInfo.GetObject
                End If
                Return _CMUserDefaults
            End Get
        End Property

        ''' <summary>
        ''' Clears only this manager's reference; the shared cache inside UserDefaultInfo is left to
        ''' its own staleness check.
        ''' </summary>
        Public Sub Invalidate()
            _CMUserDefaults = Nothing
        End Sub

        ''' <summary>
        ''' Sets the flag, then points the common connection at the given server and database using
        ''' integrated security, multiple active result sets and a 10-second connect timeout.
        ''' </summary>
        Public Shared Sub EnableCloudMode(serverName As String, databaseName As String)
            _CloudMode = True
            ConnectionManager.SetCommonConnection(String.Format("MultipleActiveResultSets=True;Application Name=Calvefen Vision;Connect Timeout=10;Integrated Security=SSPI;database={0};server={1};", databaseName, serverName), True)
        End Sub

    End Class

    ''' <summary>
    ''' User Session Date Settings
    ''' </summary>
    <Serializable>
    Public NotInheritable Class UserSessionDateDefaults
        Inherits CalvefenGeneralBusinessBase(Of UserSessionDateDefaults)
        Implements ILockableObject


#Region "Properties"

        ''' <summary>
        ''' Stored as its integer value under SESSION_PROMPT_OPTION and parsed back as an integer,
        ''' so declaration order fixes the stored values: 0 OnOpen, 1 SessionDateNotWindowsDate, 2
        ''' Never.
        ''' </summary>
        Public Enum PromptOption
            OnOpen
            SessionDateNotWindowsDate
            Never
        End Enum

        ''' <summary>
        ''' Stored the same way under SESSION_DATE_METHOD: 0 is WindowsDate and 1 is SpecificDate,
        ''' which is also the fallback when parsing fails.
        ''' </summary>
        Public Enum SessionDateMethod
            WindowsDate
            SpecificDate
        End Enum

#End Region

#Region "Business Methods"

        ''' <summary>
        ''' Always the current principal's user id, so the object reads and saves only the logged-on
        ''' user's defaults, and the lockable Id below is that same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return Principal.CurrentPrincipal.UserId
            End Get
        End Property

        Private Shared ReadOnly _SpecificDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.SpecificDate)
        Public Property SpecificDate() As Date
            Get
                Return GetProperty(_SpecificDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_SpecificDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _RevertOnLogOffProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RevertOnLogOff)
        Public Property RevertOnLogOff() As Boolean
            Get
                Return GetProperty(_RevertOnLogOffProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_RevertOnLogOffProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A change here reruns CheckValidDate on SpecificDate because of the dependency added in
        ''' AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _DateMethodProperty As PropertyInfo(Of SessionDateMethod) = RegisterProperty(Of SessionDateMethod)(Function(c) c.DateMethod)
        Public Property DateMethod() As SessionDateMethod
            Get
                Return GetProperty(_DateMethodProperty)
            End Get
            Set(value As SessionDateMethod)
                SetProperty(_DateMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PromptProperty As PropertyInfo(Of PromptOption) = RegisterProperty(Of PromptOption)(Function(c) c.Prompt)
        Public Property Prompt() As PromptOption
            Get
                Return GetProperty(_PromptProperty)
            End Get
            Set(value As PromptOption)
                SetProperty(_PromptProperty, value)
            End Set
        End Property

#End Region

#Region "  Invalidate Cached Objects  "

        ''' <summary>
        ''' Called at log off. When the manager's cached defaults say to revert, a fresh copy is
        ''' read, switched to WindowsDate and saved; otherwise nothing is written.
        ''' </summary>
        Public Shared Sub ResetOnLogOff()
            If UserDefaultManager.GetManager.CM.RevertSystemDateOnLogOff Then
                Dim udd As UserSessionDateDefaults = GetObject()
                ' RevertOnLogOff stays True in memory here, but DataPortal_Insert stores it as
                ' False because the method is now WindowsDate.
                udd.DateMethod = SessionDateMethod.WindowsDate
                udd.Save()
            End If

        End Sub

        ''' <summary>
        ''' Saves through the base class, then clears the manager's CM copy so the next read of
        ''' UserDefaultManager.CM goes back through UserDefaultInfo.GetObject.
        ''' </summary>
        Public Overrides Function Save() As UserSessionDateDefaults
            Dim returnVal As UserSessionDateDefaults = MyBase.Save

            If IsSavable Then
                ' As User Defaults can be updated in a number of different places
                ' Until invalidation is properly handles make sure that UserDefaultsManager is recreated
                ' to ensure all updates are available.
                UserDefaultManager.GetManager.Invalidate()
            End If

            Return returnVal
        End Function

#End Region

#Region "   Authorization Rules overrides    "

        ' No secuiry needed as work on current users defaults
        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Under WindowsDate, SpecificDate and RevertOnLogOff cannot be written, so a caller must
        ''' set DateMethod to SpecificDate before editing them; every other property defers to the
        ''' base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _SpecificDateProperty.Name OrElse _
               propertyName = _RevertOnLogOffProperty.Name Then
                If DateMethod = SessionDateMethod.WindowsDate Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "   Business Rules Override      "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' CheckValidDate guards SpecificDate, and the dependency reruns it whenever DateMethod
            ' changes. Switching to SpecificDate while the date lies outside every period
            ' therefore marks the object invalid at once.
            ValidationRules.AddRule(AddressOf CheckValidDate, _SpecificDateProperty)

            ValidationRules.AddDependentProperty(_DateMethodProperty, _SpecificDateProperty)

        End Sub

        ''' <summary>
        ''' Checks only under the SpecificDate method, where the date must fall inside at least one
        ''' [gl].[Period] row, inclusive at both ends. BypassPropertyChecks lets the rule read the
        ''' properties without the usual per-property checks.
        ''' </summary>
        Private Shared Function CheckValidDate(ByVal target As UserSessionDateDefaults, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                If target.DateMethod = SessionDateMethod.SpecificDate Then
                    Dim ValidDate As Boolean = ScalarCommand.RecordExists( _
                                   String.Format("SELECT NULL FROM  {0} WHERE {1} <= @DateToCheck AND {2} >= @DateToCheck", _
                                   "[gl].[Period]", "StartDate", _
                                   "EndDate"), "@DateToCheck", target.SpecificDate)

                    If Not ValidDate Then
                        ' This is the only way to get the name
                        e.Severity = RuleSeverity.Error
                        ' An Error-severity result makes the object invalid, so it cannot be saved
                        ' until the date or method changes.
                        e.Description = " " & e.PropertyName.ToFriendlyName & " does not exist in any period."
                        Return False
                    End If
                End If
            End Using

            Return True
        End Function
#End Region

#Region "   Factory Methods  "

        ''' <summary>
        ''' Uses Create rather than Fetch. DataPortal_Create still loads the saved values, but the
        ''' object is new, so Save routes to DataPortal_Insert, which merges each key.
        ''' </summary>
        Public Shared Function GetObject() As UserSessionDateDefaults
            Return DataPortal.Create(Of UserSessionDateDefaults)()
        End Function

#End Region

#Region "   Data Access      "

        Private Overloads Sub DataPortal_Create()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}({1})", "[cm].[UserDefaultsExpanded]", "@UserId")
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' No saved row: defaults are loaded and MarkDirty is called so that a
                        ' later Save writes them even if nothing is edited.
                        If dr.Read = False Then
                            'Start up with default values as none are saved
                            LoadProperty(_SpecificDateProperty, DateTime.Today)
                            LoadProperty(_RevertOnLogOffProperty, False)
                            LoadProperty(_DateMethodProperty, SessionDateMethod.WindowsDate)
                            LoadProperty(_PromptProperty, PromptOption.OnOpen)
                            MarkDirty()
                        Else
                            With dr
                                Dim ParseInteger As Integer

                                Dim SpecificDefault As Date
                                ' Text columns are parsed as in UserDefaultInfo's fetch; a failed
                                ' parse gives Date.MinValue, False, or 0, which is WindowsDate and
                                ' OnOpen for the enums.
                                Date.TryParse(.GetString("SpecificDate"), SpecificDefault)
                                LoadProperty(_SpecificDateProperty, SpecificDefault)

                                Dim BoolDefault As Boolean
                                Boolean.TryParse(.GetString("RevertOnLogOff"), BoolDefault)
                                LoadProperty(_RevertOnLogOffProperty, BoolDefault)

                                Integer.TryParse(.GetString("DateMethod"), ParseInteger)
                                ' LoadPropertyConvert converts the parsed integer to the enum type
                                ' of the property.
                                LoadPropertyConvert(_DateMethodProperty, ParseInteger)

                                Integer.TryParse(.GetString("PromptOption"), ParseInteger)
                                LoadPropertyConvert(_PromptProperty, ParseInteger)

                            End With
                        End If
                    End Using
                End Using
            End Using

            ' Rules run after loading, so a stored specific date outside every period shows as
            ' broken before any edit.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Runs inside a TransactionScope, so the four merge calls below share one transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    ' [cm].[mergeUserDefault] is called once per key with this same command, which
                    ' SaveDefault clears and refills each time.
                    cmd.CommandText = "[cm].[mergeUserDefault]"

                    ' The correction is made on the object itself, so after saving, RevertOnLogOff
                    ' also reads False in memory.
                    If ReadProperty(_RevertOnLogOffProperty) AndAlso ReadProperty(_DateMethodProperty) = SessionDateMethod.WindowsDate Then
                        'Only ever store a true value when DateMethod = SpecificDate
                        LoadProperty(_RevertOnLogOffProperty, False)
                    End If

                    'Values are passed in a dedicated table
                    SaveDefault(cmd, "SPECIFIC_SESSION_DATE", _SpecificDateProperty)
                    ' Keys are written in this fixed order, one stored-procedure call each.
                    SaveDefault(cmd, "REVERT_ON_LOG_OFF", _RevertOnLogOffProperty)
                    SaveDefault(cmd, "SESSION_DATE_METHOD", _DateMethodProperty)
                    SaveDefault(cmd, "SESSION_PROMPT_OPTION", _PromptProperty)

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Parameters are cleared first because the command is reused for every key. Boolean values
        ''' are sent as their ToString text, so RevertOnLogOff is stored as True or False and read
        ''' back by Boolean.TryParse. Dates and enums are passed as their own values.
        ''' </summary>
        Private Shadows Sub SaveDefault(ByRef cmd As SqlClient.SqlCommand, OptionKey As String, optionValue As Csla.Core.IPropertyInfo)
            'Values are saved in a dedicated table
            'Boolean values are passed as strings ('True' or 'False') not numbers (1 or 0)
            With cmd
                .Parameters.Clear()
                .Parameters.AddWithValue("@UserId", Id)
                .Parameters.AddWithValue("@OptionKey", OptionKey)
                .Parameters.AddWithValue("@OptionValue", If(optionValue.Type Is GetType(Boolean), ReadProperty(optionValue).ToString, ReadProperty(optionValue)))
                .ExecuteNonQuery()
            End With
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Shadows Sub DataPortal_Delete()
            ' Deleting is refused; the defaults are only ever created or merged.
            Throw New NotImplementedException("Cannot delete this object")
        End Sub

#End Region

#Region "ILockableObject"
        ''' <summary>
        ''' Description and Id for ILockableObject; the Id is the current user's id from the Id
        ''' property.
        ''' </summary>
        Private ReadOnly Property LockableDescription As String Implements ILockableObject.Description
            Get
                Return "User Session Date Defaults"
            End Get
        End Property

        Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property
#End Region

    End Class

End Namespace
