' Defines a CSLA business object for a priority record: a code, a description, five per-area
' active flags and a sort order, stored in the [cm].[Priority] table. Objects are created,
' fetched, saved and deleted through the data portal. Fetch reads the table directly, while saves
' and deletes go through stored procedures and write an application log entry. Before an existing
' record is saved with an area flag switched off, a nested command queries
' [cm].[PriorityReference] through the data portal, and any returned rows abort the save with a
' list of the referencing places. Lookup by code first resolves the numeric id and then loads by
' id.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation


Namespace Common

    ''' <summary>
    ''' Serializable because the data portal moves the object between client and server.
    ''' NotInheritable and the private constructor leave the factory methods and the data portal as
    ''' the only way to build one.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class Priority
        Inherits CalvefenBusinessBase(Of Priority)

        ''' <summary>
        ''' Registered property metadata. The getters and setters below route through these so CSLA
        ''' tracks values, dirtiness and rules per field.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' One flag per area in which the priority may be offered. Turning any of them off on a
        ''' saved record triggers the reference check in CheckInactiveReferences.
        ''' </summary>
        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        Private Shared ReadOnly _CaseFileActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFileActive)
        Private Shared ReadOnly _ActivityActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivityActive)
        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)
        Private Shared ReadOnly _ManufacturingActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ManufacturingActive)
        Public Shared _SortOrderProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.SortOrder)

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers. The value comes from GetNextId on create, from the PriorityId
        ''' column on fetch, and from the stored procedure's output parameter after a save.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Required and limited to 25 characters. Uniqueness is enforced separately by the rule
        ''' added in AddBusinessRules.
        ''' </summary>
        <Required()> _
        <StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Required and limited to 50 characters.
        ''' </summary>
        <Required()> _
        <StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property JobActive() As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_JobActiveProperty, value)
            End Set
        End Property

        Public Property CaseFileActive() As Boolean
            Get
                Return GetProperty(_CaseFileActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CaseFileActiveProperty, value)
            End Set
        End Property

        Public Property ActivityActive() As Boolean
            Get
                Return GetProperty(_ActivityActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActivityActiveProperty, value)
            End Set
        End Property

        Public Property ServiceActive() As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ServiceActiveProperty, value)
            End Set
        End Property

        Public Property ManufacturingActive() As Boolean
            Get
                Return GetProperty(_ManufacturingActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ManufacturingActiveProperty, value)
            End Set
        End Property

        Public Property SortOrder() As Int32
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Adds a uniqueness check on Code on top of the rules the base class registers.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The arguments name the table, the column compared with the Code value and the key
            ' column, so the rule can look in [cm].[Priority] for a row with the same code.
            ValidationRules.AddRule(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.NoDuplicatesAllowed, _
                                    New Calvefen.Vision.Platform.Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[Priority]", "Code", "PriorityId", Nothing))

        End Sub

#Region " Create a New Item "

        ''' <summary>
        ''' Private, so instances are built only through the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Looks up a priority by its code in two steps. A scalar query maps the code to
        ''' PriorityId, then the Id overload of GetObject loads the full record. For example, if
        ''' code 'HIGH' is stored with PriorityId 3, the scalar returns 3 and record 3 is fetched.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As Priority

            Dim result As Priority = Nothing

            ' Use ScalarCommand to determine the Id based on the code
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)( _
                    String.Format("SELECT {0} FROM {1}" & vbNewLine & _
                                  "                                                    WHERE {2} = @Code", _
                                  "PriorityId", "[cm].[Priority]", "Code") _
                    , "@Code", code)

            ' When the scalar query comes back without a value, the lookup fails with
            ' DoesNotExistException instead of returning Nothing.
            If id.HasValue Then
                result = GetObject(id.Value)
            Else
                Throw New DoesNotExistException(GetType(Priority))
            End If

            Return result

        End Function

        ''' <summary>
        ''' Runs for a new object. It takes an id from GetNextId and starts the record inactive in
        ''' all five areas. Code, Description and SortOrder keep their defaults until the caller
        ''' sets them.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_JobActiveProperty, False)
            LoadProperty(_CaseFileActiveProperty, False)
            LoadProperty(_ActivityActiveProperty, False)
            LoadProperty(_ServiceActiveProperty, False)
            LoadProperty(_ManufacturingActiveProperty, False)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one record by PriorityId. LoadProperty is used instead of the property setters, so
        ''' the loaded values neither mark the object dirty nor run rules.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Priority, Int32))
            ' The Using blocks close the reader, the command and the Platform connection context
            ' even when DoesNotExistException is thrown.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @PriorityCodeId", _
                                                    "[cm].[Priority]", "PriorityId")
                    cmd.Parameters.AddWithValue("@PriorityCodeId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row is read. A missing row means the id does not exist.
                        If reader.Read Then
                            With reader
                                LoadProperty(_IdProperty, .GetInteger("PriorityId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_CaseFileActiveProperty, .GetBoolean("CaseFileActive"))
                                LoadProperty(_ActivityActiveProperty, .GetBoolean("ActivityActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                                LoadProperty(_ManufacturingActiveProperty, .GetBoolean("ManufacturingActive"))
                                LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))

                                ' The audit columns go into inherited fields that have no
                                ' registered property, so they are assigned directly.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            ' Not found
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Save Data "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate because the merge procedure handles both cases.
        ''' The Transactional attribute makes CSLA run each call inside a TransactionScope, which is
        ''' rolled back if an exception escapes, such as the HasReferencesException from the
        ''' reference check.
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
        ''' Deletes by id through a stored procedure, inside a TransactionScope like the saves. The
        ''' application log entry is written before the procedure runs.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Priority, Int32))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Write an entry in the Application Log
                ApplicationLog.WriteEntry(criteria.Value, GetType(Priority), ApplicationLogAction.Delete)

                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deletePriority]"

                    cmd.Parameters.AddWithValue("@PriorityId", criteria.Value)

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Saves through [cm].[mergePriority], which receives every field and hands back the key
        ''' and the modification time. On an existing record it first runs the inactive-reference
        ''' check, which throws before anything is written when a deactivated area is still in use.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Make sure nothing is referencing this record
                If Not IsNew Then
                    CheckInactiveReferences()
                End If

                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergePriority]"
                    With cmd
                        ' InputOutput: the current Id is sent in, and the value the procedure
                        ' writes back is loaded into Id after execution, so the object ends up
                        ' holding the stored key.
                        .Parameters.AddWithValue("@PriorityId", Id).Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@Code", Code)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@JobActive", JobActive)
                        .Parameters.AddWithValue("@CaseFileActive", CaseFileActive)
                        .Parameters.AddWithValue("@ActivityActive", ActivityActive)
                        .Parameters.AddWithValue("@ServiceActive", ServiceActive)
                        .Parameters.AddWithValue("@ManufacturingActive", ManufacturingActive)
                        .Parameters.AddWithValue("@SortOrder", SortOrder)

                        ' The current user name is sent as the modifier and stored again in
                        ' _LastModifiedBy after the procedure succeeds.
                        .Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        ' Also InputOutput: the local time is sent, and the value that comes back
                        ' is what _LastModifiedDateTime receives, so the object carries the stored
                        ' timestamp.
                        .Parameters.AddWithValue("@LastModifiedOn", Date.Now).Direction = ParameterDirection.InputOutput

                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                        ' Set some properties after the updates have worked
                        LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@PriorityId").Value))
                        _LastModifiedBy = Principal.CurrentPrincipal().UserName
                        _LastModifiedDateTime = Convert.ToDateTime(.Parameters("@LastModifiedOn").Value)
                        ' During an insert IsNew still reads True here, so a new record takes its
                        ' creator and creation time from the same values as its modification audit
                        ' fields. An update leaves the fetched creation fields as they were.
                        If IsNew Then
                            _CreatedBy = _LastModifiedBy
                            _CreationDateTime = _LastModifiedDateTime
                        End If

                    End With

                    ' Write an entry in the Application Log
                    ApplicationLog.WriteEntry(Id, GetType(Priority), If(IsNew, ApplicationLogAction.Create, _
                                                                              ApplicationLogAction.Update))
                End Using

            End Using
        End Sub

        ''' <summary>
        ''' Guards against switching off an area while other records still use this priority there.
        ''' The query runs only if at least one area flag was changed in this edit and now reads
        ''' False. For example, changing JobActive from True to False meets the first test, while an
        ''' edit that only changes Description skips the check.
        ''' </summary>
        Private Sub CheckInactiveReferences()

            Dim hasReferencesQuery As String = String.Empty

            If (FieldManager.IsFieldDirty(_JobActiveProperty) AndAlso JobActive = False) OrElse _
                 (FieldManager.IsFieldDirty(_CaseFileActiveProperty) AndAlso CaseFileActive = False) OrElse _
                    (FieldManager.IsFieldDirty(_ActivityActiveProperty) AndAlso ActivityActive = False) OrElse _
                       (FieldManager.IsFieldDirty(_ServiceActiveProperty) AndAlso ServiceActive = False) OrElse _
                          (FieldManager.IsFieldDirty(_ManufacturingActiveProperty) AndAlso ManufacturingActive = False) Then

                ' Builds a SELECT over [cm].[PriorityReference] with the id and check flags as
                ' named placeholders. HasReferencesCommand binds the actual values as parameters.
                hasReferencesQuery = String.Format("SELECT * FROM {0}" & vbNewLine & _
                                                   "                ({1}," & vbNewLine & _
                                                   "                {2}," & vbNewLine & _
                                                   "                {3}," & vbNewLine & _
                                                   "                {4}," & vbNewLine & _
                                                   "                {5})", _
                                                   "[cm].[PriorityReference]", _
                                                   "@PriorityId", "@CheckJob", "@CheckCaseFile", "@CheckActivity", "@CheckService")

                If Not String.IsNullOrEmpty(hasReferencesQuery) Then
                    ' Any returned row means some object still refers to this priority in a
                    ' deactivated area, so the save is stopped with a message that lists each
                    ' place.
                    Dim cmd As HasReferencesCommand = GetReferences(hasReferencesQuery)

                    If cmd.HasReferences Then
                        Throw New HasReferencesException( _
                                FormatErrorMessage("Priority", "inactive", cmd.Results))
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Every area flag is passed negated, so each area that is currently off is checked, not
        ''' only the one just changed. For example, if ServiceActive was already False and JobActive
        ''' has just been cleared, both CheckJob and CheckService are True. DataPortal.Execute
        ''' returns the command after it has run, so the returned instance, which holds Results,
        ''' replaces the local one.
        ''' </summary>
        Private Function GetReferences(ByVal query As String) As HasReferencesCommand
            ' Execute the command 
            Dim command As New HasReferencesCommand(query, Id, Not JobActive, Not CaseFileActive, Not ActivityActive, _
                                                       Not ServiceActive, Not ManufacturingActive)
            command = DataPortal.Execute(command)
            Return command
        End Function


        ''' <summary>
        ''' Builds the text of the HasReferencesException. With RecordType 'Priority', Activity
        ''' 'inactive' and one result whose ObjectType is 'Job' and PropertyType is 'Priority', the
        ''' text is the heading line followed by '     Priority in Job' and a line break.
        ''' </summary>
        Private Shared Function FormatErrorMessage(ByVal RecordType As String, ByVal Activity As String, _
                                                    ByVal Results As List(Of ReferenceRecord)) As String

            ' Return a string in the format
            '"Cannot mark this '[RecordType]' record as [Activity] as it is referenced in the following places.
            '     [PropertyType] in [ObjectType]
            '     [PropertyType] in [ObjectType]"

            Dim result As New System.Text.StringBuilder

            result.Append("Cannot mark this '")
            result.Append(RecordType)
            result.Append("' record as ")
            result.Append(Activity)
            result.Append(" as it is referenced in the following places.")
            result.AppendLine()

            ' This record is referred to by...
            For Each record As ReferenceRecord In Results
                ' Each entry is indented by five spaces and ends with its own line break, so an
                ' empty Results list leaves only the heading line.
                result.Append(String.Format("{0}{1}", "     ", record.PropertyType))
                result.Append(" in ")
                result.Append(record.ObjectType)
                result.AppendLine()
            Next

            Return result.ToString

        End Function

#End Region

#Region " Embedded Classes "

        ''' <summary>
        ''' Serializable command object that the data portal executes against the Platform
        ''' connection and returns with its Results filled in.
        ''' </summary>
        <Serializable()> _
        Private Class HasReferencesCommand : Inherits CommandBase

            Private _Query As String
            Private _Id As Integer

            Private _checkJob As Boolean = False
            Private _checkCaseFile As Boolean = False
            Private _checkActivity As Boolean = False
            Private _checkService As Boolean = False
            Private _checkManufacturing As Boolean = False

            ''' <summary>
            ''' Created empty and added to only in DataPortal_Execute, so HasReferences stays False
            ''' until the command has run and read at least one row.
            ''' </summary>
            Private _results As New List(Of ReferenceRecord)

            Public ReadOnly Property Results() As List(Of ReferenceRecord)
                Get
                    Return _results
                End Get
            End Property

            Public ReadOnly Property HasReferences() As Boolean
                Get
                    Return _results.Count >= 1
                End Get
            End Property

            Public Sub New(ByVal Query As String, ByVal Id As Integer, _
                            ByVal CheckJob As Boolean, ByVal CheckCaseFile As Boolean, _
                            ByVal CheckActivity As Boolean, ByVal CheckService As Boolean, _
                            ByVal CheckManufacturing As Boolean)
                _Query = Query
                _Id = Id

                _checkJob = CheckJob
                _checkCaseFile = CheckCaseFile
                _checkActivity = CheckActivity
                _checkService = CheckService
                _checkManufacturing = CheckManufacturing
            End Sub

            ''' <summary>
            ''' Binds the id and all five flags as parameters. It then reads every returned row into
            ''' a ReferenceRecord built from the ObjectType and PropertyType columns.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = _Query

                        cmd.Parameters.AddWithValue("@PriorityId", _Id)

                        cmd.Parameters.AddWithValue("@CheckJob", _checkJob)
                        cmd.Parameters.AddWithValue("@CheckCaseFile", _checkCaseFile)
                        cmd.Parameters.AddWithValue("@CheckActivity", _checkActivity)
                        cmd.Parameters.AddWithValue("@CheckService", _checkService)
                        cmd.Parameters.AddWithValue("@CheckManufacturing", _checkManufacturing)

                        Using reader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            While reader.Read
                                Results.Add(New ReferenceRecord(reader.GetString("ObjectType"), _
                                                                reader.GetString("PropertyType")))
                            End While
                        End Using
                    End Using
                End Using
            End Sub

        End Class

        ''' <summary>
        ''' Serializable so the result list survives the trip back through the data portal with its
        ''' command. Each entry describes one referencing place and cannot be changed once built.
        ''' </summary>
        <Serializable()> _
        Private Class ReferenceRecord

            Private _objectType As String
            Private _propertyType As String

            Public ReadOnly Property ObjectType() As String
                Get
                    Return _objectType
                End Get
            End Property

            Public ReadOnly Property PropertyType() As String
                Get
                    Return _propertyType
                End Get
            End Property

            Public Sub New(ByVal objectType As String, ByVal propertyType As String)
                _objectType = objectType
                _propertyType = propertyType
            End Sub

        End Class

#End Region

    End Class

End Namespace
