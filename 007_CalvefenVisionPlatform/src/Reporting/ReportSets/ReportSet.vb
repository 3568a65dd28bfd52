' Holds one report set as an editable CSLA business object. It covers the set's name and group,
' where output goes (printer, file or email) and when it runs. Validation rules check the fields
' and also clear or reset the fields the current output or schedule type does not use.
' Dependent-property links make a change of type re-run the checks on the related fields. Create
' loads defaults, including the machine's default printer. Fetch reads one row by id, and insert
' and update share a merge stored procedure that returns the id and modification time before the
' child report list is saved and the action is logged.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.DataContracts
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Reporting.ReportSets

    <Serializable()> Public Class ReportSet
        Inherits CalvefenBusinessBase(Of ReportSet)
        Implements ILockableObject

#Region "ILockableObject Implementation"

        ''' <summary>
        ''' Gives the lock its description from Name. It is private, so it is only reached through
        ''' the ILockableObject interface.
        ''' </summary>
        Private ReadOnly Property IDescription As String Implements ILockableObject.Description
            Get
                Return Name
            End Get
        End Property
        ''' <summary>
        ''' Passes the public Id through to the lock interface under a private name, so the two do
        ''' not collide.
        ''' </summary>
        Private ReadOnly Property IId As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

#Region " Properties "

        ' Database Properties
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Id has no setter. It is only loaded by Fetch and by DoInsertUpdate, which reads back the
        ''' id the merge procedure returns.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Besides these attributes, the NoDuplicatesAllowed rule registered in AddBusinessRules
        ''' rejects a Name already used in [rpt].[ReportSet].
        ''' </summary>
        <Required(), StringLength(50)>
        Public Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)

        <StringLength(50)>
        Public Property GroupName As String
            Get
                Return GetProperty(_GroupNameProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupNameProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _GroupNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupName)

        ' Child Properties
        Public ReadOnly Property ReportsList As ReportSetDetailList
            Get
                ' The list is loaded lazily by the current Id on first access. On an object built
                ' by DataPortal_Create, Id still holds its default of 0 at that point.
                ' ReadProperty is used so that reading Id here skips the authorization checks that
                ' GetProperty applies.
                If Not (FieldManager.FieldExists(_ReportsListProperty)) Then
                    LoadProperty(_ReportsListProperty, ReportSetDetailList.GetList(ReadProperty(_IdProperty)))
                End If
                ' By this point the field exists, either from an earlier access or from the load
                ' just above.
                Return GetProperty(_ReportsListProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReportsListProperty As PropertyInfo(Of ReportSetDetailList) = RegisterProperty(Of ReportSetDetailList)(Function(c) c.ReportsList)

        ' Output
        <Required()>
        Public Property OutputType As OutputType
            Get
                Return GetProperty(_OutputTypeProperty)
            End Get
            Set(value As OutputType)
                SetProperty(_OutputTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _OutputTypeProperty As PropertyInfo(Of OutputType) = RegisterProperty(Of OutputType)(Function(c) c.OutputType)

        <Required()>
        Public Property FileType As FileTypes
            Get
                Return GetProperty(_FileTypeProperty)
            End Get
            Set(value As FileTypes)
                SetProperty(_FileTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _FileTypeProperty As PropertyInfo(Of FileTypes) = RegisterProperty(Of FileTypes)(Function(c) c.FileType)

        ' Printer
        Public Property Printer As String
            Get
                Return GetProperty(_PrinterProperty)
            End Get
            Set(value As String)
                SetProperty(_PrinterProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PrinterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Printer)

        ' File
        Public Property FileDestination As String
            Get
                Return GetProperty(_FileDestinationProperty)
            End Get
            Set(value As String)
                SetProperty(_FileDestinationProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _FileDestinationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FileDestination)

        ' Email
        <RegularExpression(RegExPatterns.Email), StringLength(100)>
        Public Property Email As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(value As String)
                SetProperty(_EmailProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

        ' Scheduling
        <Required()>
        Public Property ScheduleType As ScheduleTypes
            Get
                Return GetProperty(_ScheduleTypeProperty)
            End Get
            Set(value As ScheduleTypes)
                SetProperty(_ScheduleTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ScheduleTypeProperty As PropertyInfo(Of ScheduleTypes) = RegisterProperty(Of ScheduleTypes)(Function(c) c.ScheduleType)

        ''' <summary>
        ''' Nullable, because a start is only demanded when ScheduleType is not Never (see
        ''' StartDateTimeRequired). Choosing Never sets it back to Nothing.
        ''' </summary>
        Public Property StartDateTime As Date?
            Get
                Return GetProperty(_StartDateTimeProperty)
            End Get
            Set(value As Date?)
                SetProperty(_StartDateTimeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateTimeProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartDateTime)

        ''' <summary>
        ''' DaysOfWeek and DaysOfMonth share the one ScheduleDetail column. Only the one that
        ''' matches ScheduleType is saved or loaded, and ScheduleTypeChange empties the other.
        ''' </summary>
        Public Property DaysOfWeek As String
            Get
                Return GetProperty(_DaysOfWeekProperty)
            End Get
            Set(value As String)
                SetProperty(_DaysOfWeekProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DaysOfWeekProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DaysOfWeek)

        Public Property DaysOfMonth As String
            Get
                Return GetProperty(_DaysOfMonthProperty)
            End Get
            Set(value As String)
                SetProperty(_DaysOfMonthProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DaysOfMonthProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DaysOfMonth)

        <Required()>
        Public Property Frequency As ScheduleFrequency
            Get
                Return GetProperty(_FrequencyProperty)
            End Get
            Set(value As ScheduleFrequency)
                SetProperty(_FrequencyProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _FrequencyProperty As PropertyInfo(Of ScheduleFrequency) = RegisterProperty(Of ScheduleFrequency)(Function(c) c.Frequency)

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' The detail list is a child object, so edits inside it would not otherwise show up as a
        ''' change to this object. Raising PropertyHasChanged for ReportsList marks this object
        ''' changed and raises its notification whenever the list or one of its details changes.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If (TypeOf e.ChildObject Is ReportSetDetailList OrElse TypeOf e.ChildObject Is ReportSetDetail) Then PropertyHasChanged(_ReportsListProperty.Name)
        End Sub

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Every rule here is added at priority 5. The duplicate check is given the table, the
            ' column that must be unique and the key column, which presumably lets the row being
            ' edited be left out of the comparison.
            ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_NameProperty, "[rpt].[ReportSet]", "Name", "ReportSetId"), 5)

            ' Handle Output Type Changes
            ValidationRules.AddRule(Of ReportSet)(AddressOf OutputTypeChange, _OutputTypeProperty, 5)

            ' Handle scheduling changes
            ValidationRules.AddRule(Of ReportSet)(AddressOf ScheduleTypeChange, _ScheduleTypeProperty, 5)
            ' CheckDays is registered on both day properties. Each run checks only the property
            ' named in e.PropertyName, so one empty field never reports its error against the
            ' other.
            ValidationRules.AddRule(Of ReportSet)(AddressOf CheckDays, _DaysOfWeekProperty, 5)
            ValidationRules.AddRule(Of ReportSet)(AddressOf CheckDays, _DaysOfMonthProperty, 5)
            ' Changing ScheduleType re-runs the rules on both day fields. For example, switching
            ' to DaysOfWeek while DaysOfWeek is empty raises "No days of the week selected" at
            ' once, not only when the days field is next edited.
            ValidationRules.AddDependentProperty(_ScheduleTypeProperty, _DaysOfWeekProperty)
            ValidationRules.AddDependentProperty(_ScheduleTypeProperty, _DaysOfMonthProperty)

            ' Linking this rule to ScheduleType means a change away from Never immediately flags a
            ' missing start time.
            ValidationRules.AddRule(Of ReportSet)(AddressOf StartDateTimeRequired, _StartDateTimeProperty, 5)
            ValidationRules.AddDependentProperty(_ScheduleTypeProperty, _StartDateTimeProperty)

            ' Validate values based on selected output type
            ValidationRules.AddRule(Of ReportSet)(AddressOf HasPrinter, _PrinterProperty, 5)
            ' Printer, FileDestination and Email are each rechecked when OutputType changes, so
            ' the destination the new type needs is reported as soon as the type is picked.
            ValidationRules.AddDependentProperty(_OutputTypeProperty, _PrinterProperty)
            ValidationRules.AddRule(Of ReportSet)(AddressOf HasFileDestination, _FileDestinationProperty, 5)
            ValidationRules.AddDependentProperty(_OutputTypeProperty, _FileDestinationProperty)

            ' Also validate destination path
            ValidationRules.AddRule(Of ReportSet)(AddressOf DocumentFolderIsOnNetwork, _FileDestinationProperty, 5)
            ' The Email property's regex and length attributes still apply. This rule only adds
            ' that the address must be present when output is by email.
            ValidationRules.AddRule(Of ReportSet)(AddressOf HasEmail, _EmailProperty, 5)
            ValidationRules.AddDependentProperty(_OutputTypeProperty, _EmailProperty)
        End Sub

        ''' <summary>
        ''' This rule changes data rather than checking it, and it always passes. It empties the
        ''' destinations the chosen OutputType does not use, and printing forces FileType to PDF.
        ''' For example, choosing File empties Printer and Email. HasPrinter and HasEmail then pass
        ''' because OutputType is not Printer or Email, while HasFileDestination fails until a path
        ''' is entered. Any other OutputType value changes nothing here.
        ''' </summary>
        Private Shared Function OutputTypeChange(target As ReportSet, e As RuleArgs) As Boolean
            Select Case target.OutputType
                Case OutputType.Email
                    target.Printer = String.Empty
                    target.FileDestination = String.Empty
                Case OutputType.File
                    target.Printer = String.Empty
                    target.Email = String.Empty
                Case OutputType.Printer
                    target.Email = String.Empty
                    target.FileDestination = String.Empty
                    target.FileType = FileTypes.PDF
            End Select
            Return True
        End Function

        ''' <summary>
        ''' This rule also changes data and always passes. DaysOfMonth and DaysOfWeek each clear the
        ''' other's field. Never clears both day fields and the start time and resets Frequency to
        ''' Periodically. Once does the same except that it keeps the start time, which
        ''' StartDateTimeRequired still demands.
        ''' </summary>
        Private Shared Function ScheduleTypeChange(target As ReportSet, e As RuleArgs) As Boolean
            Select Case target.ScheduleType
                Case ScheduleTypes.DaysOfMonth : target.DaysOfWeek = String.Empty
                Case ScheduleTypes.DaysOfWeek : target.DaysOfMonth = String.Empty
                Case ScheduleTypes.Never
                    target.DaysOfMonth = String.Empty
                    target.DaysOfWeek = String.Empty
                    target.StartDateTime = Nothing
                    target.Frequency = ScheduleFrequency.Periodically
                Case ScheduleTypes.Once
                    target.DaysOfMonth = String.Empty
                    target.DaysOfWeek = String.Empty
                    target.Frequency = ScheduleFrequency.Periodically
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Fails only when the schedule type needs the very day field being checked and that field
        ''' is null or empty. Any other combination passes.
        ''' </summary>
        Private Shared Function CheckDays(target As ReportSet, e As RuleArgs) As Boolean
            If target.ScheduleType = ScheduleTypes.DaysOfMonth AndAlso e.PropertyName.Equals(_DaysOfMonthProperty.Name) AndAlso String.IsNullOrEmpty(target.DaysOfMonth) Then
                e.Description = "No days of the month selected"
                Return False
            ElseIf target.ScheduleType = ScheduleTypes.DaysOfWeek AndAlso e.PropertyName.Equals(_DaysOfWeekProperty.Name) AndAlso String.IsNullOrEmpty(target.DaysOfWeek) Then
                e.Description = "No days of the week selected"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Every schedule type except Never needs a start, Once included. For example, switching
        ''' from Never to Once with no start set fails with "Start date and time required".
        ''' </summary>
        Private Shared Function StartDateTimeRequired(target As ReportSet, e As RuleArgs) As Boolean
            If Not target.ScheduleType = ScheduleTypes.Never Then
                If Not target.StartDateTime.HasValue Then
                    e.Description = "Start date and time required"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' The printer name is only required when output goes to a printer. Under any other output
        ''' type an empty Printer is expected, because OutputTypeChange clears it.
        ''' </summary>
        Private Shared Function HasPrinter(target As ReportSet, e As RuleArgs) As Boolean
            If target.OutputType = OutputType.Printer AndAlso String.IsNullOrEmpty(target.Printer) Then
                e.Description = "No printer selected"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors HasPrinter: the destination path is only required for File output.
        ''' </summary>
        Private Shared Function HasFileDestination(target As ReportSet, e As RuleArgs) As Boolean
            If target.OutputType = OutputType.File AndAlso String.IsNullOrEmpty(target.FileDestination) Then
                e.Description = "File destination required"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Mirrors HasPrinter: the address is only required for Email output.
        ''' </summary>
        Private Shared Function HasEmail(target As ReportSet, e As RuleArgs) As Boolean
            If target.OutputType = OutputType.Email AndAlso String.IsNullOrEmpty(target.Email) Then
                e.Description = "Email address required"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' The constructor is private, so instances come through the data portal rather than direct
        ''' construction.
        ''' </summary>
        Private Sub New()
            MyBase.New()

            DisableIEditableObject = True
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The defaults are printer output, PDF, no schedule, no start and periodic frequency.
        ''' These already meet the schedule rules, and HasPrinter is met only if a default printer
        ''' is found below.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_OutputTypeProperty, OutputType.Printer)
            LoadProperty(_FileTypeProperty, FileTypes.PDF)
            LoadProperty(_ScheduleTypeProperty, ScheduleTypes.Never)
            LoadProperty(_StartDateTimeProperty, Nothing)
            LoadProperty(_FrequencyProperty, ScheduleFrequency.Periodically)

            ' Load default printer
            For Each pi As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                ' Each installed printer name is loaded into a PrinterSettings object so its
                ' IsDefaultPrinter flag can be read. The first default found wins. If none is
                ' flagged, Printer stays unset and HasPrinter fails for the printer output chosen
                ' above.
                Dim ps As New System.Drawing.Printing.PrinterSettings With {
                    .PrinterName = pi
                }
                If ps.IsDefaultPrinter Then
                    LoadProperty(_PrinterProperty, pi)
                    Exit For
                End If
            Next

            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by the id in the criteria. LoadProperty fills the fields without running
        ''' rules or marking the object changed. DoesNotExistException is thrown when no row
        ''' matches.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ReportSet, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The table and column names formatted in here are fixed literals, and the id
                    ' travels as the @ReportSetId parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ReportSetId", "[rpt].[ReportSet]", "ReportSetId")
                    cmd.Parameters.AddWithValue("@ReportSetId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New DoesNotExistException(GetType(ReportSet))

                        With dr
                            LoadProperty(_IdProperty, .GetInteger("ReportSetId"))
                            LoadProperty(_NameProperty, .GetString("Name"))
                            LoadProperty(_GroupNameProperty, .GetString("GroupName"))
                            LoadProperty(_OutputTypeProperty, .GetEnum(Of OutputType)("OutputTypeId"))
                            LoadProperty(_FileTypeProperty, .GetEnum(Of FileTypes)("FileTypeId"))
                            LoadProperty(_PrinterProperty, .GetString("Printer"))
                            LoadProperty(_FileDestinationProperty, .GetString("FileDestination"))
                            LoadProperty(_EmailProperty, .GetString("Email"))
                            LoadProperty(_ScheduleTypeProperty, .GetEnum(Of ScheduleTypes)("ScheduleTypeId"))
                            LoadProperty(_StartDateTimeProperty, .GetNullableDateTime("ScheduleStartTime"))
                            LoadProperty(_FrequencyProperty, .GetEnum(Of ScheduleFrequency)("ScheduleFrequencyId"))
                            ' ScheduleDetail goes into whichever day field matches the stored
                            ' schedule type. For other types both day fields are left unloaded.
                            If (ScheduleType = ScheduleTypes.DaysOfWeek) Then
                                LoadProperty(_DaysOfWeekProperty, .GetString("ScheduleDetail"))
                            ElseIf (ScheduleType = ScheduleTypes.DaysOfMonth) Then
                                LoadProperty(_DaysOfMonthProperty, .GetString("ScheduleDetail"))
                            End If

                            ' These audit fields are set directly, and DoInsertUpdate also keeps
                            ' them current after each save.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update both run the same merge procedure inside a TransactionScope. The
        ''' procedure, rather than the caller, decides between adding and changing the row.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Deletes by the id in the criteria through a stored procedure, under a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of ReportSet, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[rpt].[deleteReportSet]"

                    cmd.Parameters.AddWithValue("@ReportSetId", criteria.Value)

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds the merge call from the current property values and runs it. It then reads back
        ''' the id and modification time and fills the audit fields. After that it saves the child
        ''' list and writes a log entry. Both DataPortal_Insert and DataPortal_Update call it.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[rpt].[mergeReportSet]"

                    ' Id goes out as InputOutput. For a new object it carries the current value (0
                    ' unless loaded) and comes back holding whatever id the procedure sets.
                    Dim idParam = cmd.Parameters.AddWithValue("@ReportSetId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    ' Now is sent as the modification time, and the value the procedure returns in
                    ' this parameter is what gets stored in _LastModifiedDateTime.
                    Dim modifiedOnParam = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    modifiedOnParam.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@Name", Name)
                        .AddWithValue("@GroupName", GroupName)
                        .AddWithValue("@OutputTypeId", OutputType)
                        .AddWithValue("@FileTypeId", FileType)
                        .AddWithValue("@FileDestination", FileDestination)
                        .AddWithValue("@Printer", Printer)
                        .AddWithValue("@Email", Email)
                        .AddWithValue("@ScheduleTypeId", ScheduleType)
                        ' A missing start is sent as DBNull.Value. ADO.NET treats a parameter
                        ' whose value is Nothing as not supplied rather than as a database null.
                        .AddWithValue("@StartDateTime", If(StartDateTime.HasValue, CObj(StartDateTime.Value), DBNull.Value))
                        .AddWithValue("@ScheduleFrequencyId", Frequency)
                        ' Mirrors the fetch: only the day field matching ScheduleType is stored.
                        ' Other types store a database null.
                        If (ScheduleType = ScheduleTypes.DaysOfWeek) Then
                            .AddWithValue("@ScheduleDetail", DaysOfWeek)
                        ElseIf (ScheduleType = ScheduleTypes.DaysOfMonth) Then
                            .AddWithValue("@ScheduleDetail", DaysOfMonth)
                        Else
                            .AddWithValue("@ScheduleDetail", DBNull.Value)
                        End If
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    ' The returned id replaces the one sent, so a newly inserted set takes on its
                    ' database key here.
                    LoadProperty(_IdProperty, CInt(idParam.Value))
                    _LastModifiedDateTime = CDate(modifiedOnParam.Value)
                    _LastModifiedBy = Global.Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserName()

                    ' For a new object the creation audit fields copy the modification values just
                    ' returned, so both pairs match after the first save.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' This runs after Id has been loaded, so a newly inserted set already carries
                    ' its key when this object is passed to the children as their parent.
                    FieldManager.UpdateChildren(Me)

                    ' IsNew chooses between a Created and an Updated entry, keyed by the set's Id.
                    ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Created, ApplicationLogAction.Updated))
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
