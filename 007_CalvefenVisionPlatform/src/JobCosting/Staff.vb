' Represents one job-costing staff record as a CSLA editable business object, backed by the
' [cm].[Staff] table. The data portal fills it on create or fetch, and saves it through one merge
' stored procedure and deletes it through a delete procedure. Its physical address is a child
' object that loads by the staff Id and is saved together with it. Validation ties the staff's job
' and service active flags to those of the chosen labour rate. Before an existing record is saved
' while one of its flags is off, a nested command queries [cm].[StaffReference] and stops the save
' if any references come back.
#Region " Imports "

Imports Csla
Imports Csla.Data
Imports Csla.Validation

Imports System.Text

Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core

Imports Calvefen.Vision.Platform.Extensions

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Utility
Imports Calvefen.Vision.Platform.Security

Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

#End Region

Namespace JobCosting

    ''' <summary>
    ''' Implements ILockableObject so the record can be identified to the locking code by its Id and
    ''' described by its Code.
    ''' </summary>
    <Serializable()> _
    Public Class Staff
        Inherits CalvefenBusinessBase(Of Staff)
        Implements ILockableObject

#Region " Property Declarations "

        '* Staff Identifier
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Id has no public setter; it changes only through LoadProperty in DataPortal_Create,
        ''' DataPortal_Fetch and after the merge procedure returns its output value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Code is also checked against other rows of [cm].[Staff] by the NoDuplicatesAllowed rule
        ''' added in AddBusinessRules.
        ''' </summary>
        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        <StringLength(5)> _
        Public Property Salutation() As String
            Get
                Return GetProperty(_SalutationProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalutationProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Salutation)

        <Required(), StringLength(50)> _
        Public Property FirstName() As String
            Get
                Return GetProperty(_FirstNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_FirstNameProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstName)

        <Required(), StringLength(50)> _
        Public Property LastName() As String
            Get
                Return GetProperty(_LastNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LastNameProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastName)

        <StringLength(50)> _
        Public Property Position() As String
            Get
                Return GetProperty(_PositionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PositionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)

        <StringLength(25)> _
        Public Property Telephone() As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TelephoneProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)

        <StringLength(25)> _
        Public Property Mobile() As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_MobileProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)

        ''' <summary>
        ''' The email format is checked against the shared RegExPatterns.Email pattern, on top of
        ''' the 100-character limit.
        ''' </summary>
        <StringLength(100), RegularExpression(RegExPatterns.Email)> _
        Public Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_EmailProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

        ''' <summary>
        ''' JobActive and ServiceActive are both inputs to ValidateLabourRateActive, and switching
        ''' either one off triggers the reference check on save.
        ''' </summary>
        Public Property JobActive() As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_JobActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)

        Public Property ServiceActive() As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ServiceActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)

        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)

        ''' <summary>
        ''' The address is a child object loaded with Address.GetObject(Id, AddressType.Physical),
        ''' so Id must already be set when it loads; FieldManager.UpdateChildren saves it together
        ''' with the staff row.
        ''' </summary>
        Public Property PhysicalAddress() As Address
            Get
                Return GetProperty(_PhysicalAddressProperty)
            End Get
            Set(ByVal value As Address)
                SetProperty(_PhysicalAddressProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of Address) = RegisterProperty(Of Address)(Function(c) c.PhysicalAddress)

        ''' <summary>
        ''' StaffType holds the StaffTypeId column value.
        ''' </summary>
        Public Property StaffType() As Integer
            Get
                Return GetProperty(_StaffTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StaffTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StaffTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StaffType)

        ''' <summary>
        ''' LabourRate holds the LabourRateId key, not an amount; ValidateLabourRateActive uses it
        ''' to look up the rate's own active flags.
        ''' </summary>
        <Required()> _
        Public Property LabourRate() As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)

#End Region


#Region " Validation Rules "

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The duplicate check looks for Code in [cm].[Staff] and excludes the row whose
            ' StaffId is this one. It is added at priority 5 so that it is ordered after the
            ' default-priority rules on Code.
            ValidationRules.AddRule( _
                    AddressOf NoDuplicatesAllowed, _
                    New NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[Staff]", "Code", "StaffId", Nothing), _
                    5)

            ' ValidateLabourRateActive is attached to LabourRate, so its broken-rule message shows
            ' against the labour rate field.
            ValidationRules.AddRule( _
                    AddressOf ValidateLabourRateActive, _
                    _LabourRateProperty)

            ' Because of these dependencies, a change to ServiceActive or JobActive reruns the
            ' LabourRate rules. This lets the mismatch error appear or clear without anyone
            ' editing LabourRate.
            ValidationRules.AddDependentProperty(_ServiceActiveProperty, _LabourRateProperty)
            ValidationRules.AddDependentProperty(_JobActiveProperty, _LabourRateProperty)
        End Sub

        ''' <summary>
        ''' Compares the staff's two active flags with those of the selected labour rate. It fails
        ''' only when the staff is active in just one area and the rate covers only the other area.
        ''' </summary>
        Private Shared Function ValidateLabourRateActive(ByVal target As Staff, _
                                                         ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The rate is looked up before any flag test, so every run of this rule loads a
            ' LabourRateDetailInfo for the current LabourRate id.
            Dim lrate = LabourRateDetailInfo.GetObject(target.LabourRate)

            ' A staff member active for both jobs and service, or for neither, is accepted
            ' whatever the rate's flags are.
            If (target.JobActive = True AndAlso target.ServiceActive) Then
                Return True
            End If

            If target.ServiceActive = False AndAlso target.JobActive = False Then
                Return True
            End If

            ' Staff JobActive=False with ServiceActive=True, and a rate with JobActive=True and
            ' ServiceActive=False, fails as "job active only". The ElseIf catches staff
            ' JobActive=True with ServiceActive=False and a rate with JobActive=False and
            ' ServiceActive=True, which fails as "service active only". A rate with neither flag
            ' set falls through both branches and passes.
            If (target.JobActive = False AndAlso lrate.JobActive = True) Then
                If lrate.ServiceActive = False Then
                    e.Description = String.Format("Labour rate selected is job active only.", JobInvoicingMethod.CostPlus.ToString().ToFriendlyName())
                    e.Severity = Csla.Validation.RuleSeverity.Error
                    Return False
                End If

            ElseIf (target.ServiceActive = False AndAlso _
                    lrate.JobActive = False AndAlso lrate.ServiceActive = True) Then
                e.Description = String.Format("Labour rate selected is service active only.", JobInvoicingMethod.CostPlus.ToString().ToFriendlyName())
                e.Severity = Csla.Validation.RuleSeverity.Error
                Return False
            End If

            ' This is reached when the rate covers the staff's active area, for example staff
            ' JobActive=True with ServiceActive=False and a rate active for both.
            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor forces instances to come through the factory methods and the
        ''' data portal. Setting DisableIEditableObject makes data-binding BeginEdit, CancelEdit and
        ''' EndEdit calls do nothing for this object.
        ''' </summary>
        Private Sub New()
            ' Disables use of New Keyword
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Looks up the StaffId for a Code with a parameterised scalar query, then passes it to the
        ''' Integer overload of GetObject to load the full object.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As Staff
            Dim id As Integer? = _
                ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                                  "                                                  WHERE {2} = @Code", _
                                                                  "StaffId", _
                                                                  "[cm].[Staff]", _
                                                                  "Code"), _
                                                                  "@Code", code)
            ' A Nothing result means no row has that Code, and the caller receives
            ' DoesNotExistException instead of an empty object.
            If id Is Nothing Then
                Throw New DoesNotExistException(GetType(Staff))
            Else
                Return GetObject(id.Value)
            End If
        End Function

#End Region

#Region " Data Access (Server Side Only) "

        ''' <summary>
        ''' Sets up a new record: a fresh Id, both active flags off, and an address child created
        ''' for that Id.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' Id has to be loaded first because the address lookup two lines down is keyed on it.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_JobActiveProperty, False)
            LoadProperty(_ServiceActiveProperty, False)
            LoadProperty(_PhysicalAddressProperty, Address.GetObject(Id, AddressType.Physical))

            MyBase.DataPortal_Create()
            ' With both flags set to False at creation, ValidateLabourRateActive accepts the
            ' record straight away through its "neither active" branch.
            ValidationRules.CheckRules(_LabourRateProperty)
        End Sub

        ''' <summary>
        ''' Loads one row by StaffId into the properties and audit fields, then loads the physical
        ''' address child and runs every rule.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Staff, Integer))

            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                                        "[cm].[Staff]", _
                                                        "StaffId", _
                                                        "@StaffId")
                    command.Parameters.AddWithValue("@StaffId", criteria.Value)
                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                        ' Only the first row is read, since StaffId is the key. When no row comes
                        ' back, DoesNotExistException is thrown before anything is loaded.
                        If reader.Read Then

                            With reader
                                LoadProperty(_IdProperty, .GetInteger("StaffId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_SalutationProperty, .GetString("Salutation"))
                                LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                                LoadProperty(_LastNameProperty, .GetString("LastName"))
                                LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                                LoadProperty(_MobileProperty, .GetString("Mobile"))
                                LoadProperty(_LabourRateProperty, .GetInteger("LabourRateId"))
                                LoadProperty(_EmailProperty, .GetString("Email"))
                                LoadProperty(_PositionProperty, .GetString("Position"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                                LoadProperty(_StaffTypeProperty, .GetInteger("StaffTypeId"))
                                LoadProperty(_RemarksProperty, .GetString("Remarks"))

                                ' The audit fields are assigned directly, not through
                                ' LoadProperty, because they are not registered properties in this
                                ' class.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            End With

                        Else
                            Throw New DoesNotExistException(GetType(Staff))

                        End If

                    End Using

                End Using

                ' The address is loaded after the reader has closed but still inside the
                ' connection context, using the Id just read from the row.
                LoadProperty(_PhysicalAddressProperty, Address.GetObject(Id, AddressType.Physical))

            End Using

            ' CheckRules with no argument reruns every rule, including the duplicate-Code query
            ' and the labour rate lookup, so a fetched record reflects current data.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, and each runs inside a TransactionScope so that
        ''' the merge, the child saves and the log entry commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Deletion is done entirely by [cm].[deleteStaff] using the criteria id, without loading
        ''' the object first.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Staff, Integer))

            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The log entry is written before the procedure runs, inside the same
                ' TransactionScope.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using command As SqlClient.SqlCommand = context.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[deleteStaff]"
                    command.Parameters.AddWithValue("@StaffId", criteria.Value)
                    command.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the record with [cm].[mergeStaff], then reads back the Id and modified time, sets
        ''' the audit fields, saves child objects and writes a log entry.
        ''' </summary>
        Private Sub DoInsertUpdate()

            ' New records skip the reference check because nothing can refer to them yet. For
            ' existing records it runs before any database write, so a HasReferencesException
            ' leaves the row unchanged.
            If Not IsNew Then
                CheckInactiveReferences()
            End If

            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[mergeStaff]"
                    ' @StaffId is input/output: the procedure receives the current Id and hands
                    ' back the stored Id, which is loaded into the object after execution.
                    Dim pId As SqlClient.SqlParameter = command.Parameters.AddWithValue("@StaffId", Id)
                    pId.Direction = ParameterDirection.InputOutput

                    ' @LastModifiedOn goes in as the local time and is read back afterwards, so
                    ' the object keeps whatever timestamp the procedure stored.
                    Dim pLastModifiedOn As SqlClient.SqlParameter = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    pLastModifiedOn.Direction = ParameterDirection.InputOutput

                    With command
                        .Parameters.AddWithValue("@Code", Code)
                        .Parameters.AddWithValue("@Salutation", Salutation)
                        .Parameters.AddWithValue("@FirstName", FirstName)
                        .Parameters.AddWithValue("@LastName", LastName)
                        .Parameters.AddWithValue("@Position", Position)
                        .Parameters.AddWithValue("@Telephone", Telephone)
                        .Parameters.AddWithValue("@Mobile", Mobile)
                        .Parameters.AddWithValue("@Email", Email)
                        .Parameters.AddWithValue("@JobActive", JobActive)
                        .Parameters.AddWithValue("@ServiceActive", ServiceActive)
                        .Parameters.AddWithValue("@Remarks", Remarks)
                        .Parameters.AddWithValue("@LabourRateId", LabourRate)
                        .Parameters.AddWithValue("@StaffTypeId", StaffType)
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                    End With

                    command.ExecuteNonQuery()

                    ' The returned Id is loaded before UpdateChildren so that child objects saved
                    ' afterwards see the stored Id.
                    LoadProperty(_IdProperty, CType(pId.Value, Integer))

                    _LastModifiedDateTime = CType(pLastModifiedOn.Value, DateTime)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName

                    ' IsNew is still True here because the data portal marks the object old only
                    ' after DataPortal_Insert returns. On an insert, the creation fields therefore
                    ' copy the modified values.
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' This saves registered child objects such as PhysicalAddress in the same
                    ' transaction as the staff row.
                    FieldManager.UpdateChildren(Me)

                    ' IsNew is still True during an insert, so the log action is Add for an insert
                    ' and Edit for an update.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))

                End Using
            End Using
        End Sub

#End Region

#Region " Inactive Reference Checks "

        ''' <summary>
        ''' Runs only when at least one active flag is off. It queries the [cm].[StaffReference]
        ''' function and throws a HasReferencesException listing every reference it finds.
        ''' </summary>
        Private Sub CheckInactiveReferences()
            Dim query As String = String.Empty

            ' With both flags True nothing is deactivated, so no query is built and the save goes
            ' ahead.
            If JobActive = False OrElse ServiceActive = False Then
                query = String.Format("SELECT * FROM {0}(@StaffId, @ActiveJob, @ActiveService)", "[cm].[StaffReference]")

                If Not String.IsNullOrEmpty(query) Then
                    Dim result = GetReferences(query)

                    If result.HasReferences Then
                        Throw New HasReferencesException(FormatErrorMessage(result.Results))
                    End If
                End If
            End If
        End Sub

        Private Function GetReferences(ByVal query As String) As HasReferencesCommand
            ' The flags are inverted so that only the areas being switched off are checked. For
            ' example, JobActive=True with ServiceActive=False sends @ActiveJob=False and
            ' @ActiveService=True.
            Dim command As New HasReferencesCommand(query, Id, Not JobActive, Not ServiceActive)
            ' DataPortal.Execute can run the command on the server and return a different
            ' instance, so the returned object is the one whose Results are read.
            command = DataPortal.Execute(command)
            Return command
        End Function

        ''' <summary>
        ''' Builds the exception text: a heading that names the switched-off areas, then one line
        ''' per reference in the form ObjectType 'PropertyType'.
        ''' </summary>
        Private Function FormatErrorMessage(ByVal results As List(Of ReferenceRecord)) As String
            Dim sb As New StringBuilder()
            ' For each flag that is False, the matching word "Jobs" or "Service" goes into the
            ' list, and the ToDelimeterSeparatedString extension joins the list for the heading.
            sb.AppendLine(String.Format("Cannot mark this 'Staff' record as inactive for {0} as it is referenced by the following :", _
                                        New List(Of String)({If(JobActive, String.Empty, "Jobs"), _
                                                             If(ServiceActive, String.Empty, "Service")}).ToDelimeterSeparatedString(", ", "and")))

            ' Each ReferenceRecord adds one line, in the order the query returned the rows.
            For Each r As ReferenceRecord In results
                sb.AppendLine(String.Format("{0} '{1}'", r.ObjectType, r.PropertyType))
            Next

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Serializable because the data portal may carry the command, with its query, id, flags
        ''' and collected results, to the server and back.
        ''' </summary>
        <Serializable()> _
        Private Class HasReferencesCommand
            Inherits CommandBase

            Private _query As String
            Private _id As Integer
            Private _checkJob As Boolean = False
            Private _checkService As Boolean = False

            Private _results As List(Of ReferenceRecord) = New List(Of ReferenceRecord)
            Public ReadOnly Property Results() As List(Of ReferenceRecord)
                Get
                    Return _results
                End Get
            End Property

            Public ReadOnly Property HasReferences As Boolean
                Get
                    ' Any single returned row is enough to block the deactivation.
                    Return _results.Count >= 1
                End Get
            End Property

            Public Sub New(ByVal query As String, ByVal id As Integer, ByVal checkJob As Boolean, ByVal checkService As Boolean)
                _query = query
                _id = id
                _checkJob = checkJob
                _checkService = checkService
            End Sub

            ''' <summary>
            ''' Runs the query text passed in by Staff with the id and the two check flags as
            ''' parameters. It reads every row into Results, trimming PropertyType and leaving
            ''' ObjectType as returned.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using command = context.Connection.CreateCommand
                        command.CommandType = CommandType.Text
                        command.CommandText = _query
                        command.Parameters.AddWithValue("@StaffId", _id)
                        command.Parameters.AddWithValue("@ActiveJob", _checkJob)
                        command.Parameters.AddWithValue("@ActiveService", _checkService)

                        Using reader = New ExtendedSafeDataReader(command.ExecuteReader)
                            While reader.Read
                                Results.Add(New ReferenceRecord(reader.GetString("ObjectType"), reader.GetString("PropertyType").Trim))
                            End While
                        End Using
                    End Using
                End Using
            End Sub
        End Class

        ''' <summary>
        ''' A read-only pair of strings for one referencing row. It is Serializable so that it can
        ''' travel back inside HasReferencesCommand.Results.
        ''' </summary>
        <Serializable()> _
        Private Class ReferenceRecord
            Private _objectType As String
            Public ReadOnly Property ObjectType As String
                Get
                    Return _objectType
                End Get
            End Property

            Private _propertyType As String
            Public ReadOnly Property PropertyType As String
                Get
                    Return _propertyType
                End Get
            End Property

            Public Sub New(ByVal ObjectType As String, ByVal PropertyType As String)
                _objectType = ObjectType
                _propertyType = PropertyType
            End Sub
        End Class

#End Region

#Region " ILockable Methods "

        ''' <summary>
        ''' The interface members are private and reachable only through ILockableObject: the lock
        ''' description is the staff Code, and the lock id is the staff Id.
        ''' </summary>
        Private ReadOnly Property LockedDescription As String Implements ILockableObject.Description
            Get
                Return Code
            End Get
        End Property

        Private ReadOnly Property LockedId As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class

End Namespace
