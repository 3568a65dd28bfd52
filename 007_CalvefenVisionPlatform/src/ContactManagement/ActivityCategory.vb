' Represents one editable activity category: a code, a description and four flags that say whether
' the category is active for remarks, emails, tasks and phone calls. The object is saved to the
' platform database through the CSLA data portal. Loading goes through DataPortal_Fetch and a
' stored procedure. Saves run DoInsertUpdate inside a transaction scope, which calls one merge
' procedure for both new and existing rows and then writes an application log entry. Before an
' existing record is saved, CheckInactiveReferences uses the nested HasReferencesCommand to ask
' whether any flag being switched off is still in use, and stops the save with a readable list of
' those references. The nested classes are serializable so the command and its results can travel
' through the data portal.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Exception

Namespace ContactManagement

    ''' <summary>
    ''' Editable business object whose state lives in registered CSLA properties, so setters go
    ''' through SetProperty and take part in dirty tracking; the private constructor leaves creation
    ''' to the data portal and to the shared GetObject lookup.
    ''' </summary>
    <Serializable()> _
    Public Class ActivityCategory
        Inherits CalvefenBusinessBase(Of ActivityCategory)
        Implements ILockableObject

#Region "Fields & Properties"

#Region "Id"
        ''' <summary>
        ''' Id field backer for Id
        ''' </summary>
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ActivityCategory) c.Id)

        ''' <summary>
        ''' Gets the Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Id has no setter and is only ever loaded: from GetNextId on creation, from the
                ' fetched row, or from the merge procedure's output after an insert.
                Return GetProperty(_IdProperty)
            End Get
        End Property
#End Region

#Region "Code"
        ''' <summary>
        ''' Code field backer
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ActivityCategory) c.Code)

        ''' <summary>
        ''' Get/Sets the code
        ''' </summary>
        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                ' SetProperty marks the field as changed, which later lets the save path tell an
                ' edited record from an unchanged one.
                SetProperty(_CodeProperty, value)
            End Set
        End Property
#End Region
#Region "Description"
        ''' <summary>
        ''' Description Field
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ActivityCategory) c.Description)

        ''' <summary>
        ''' Get/Sets the description
        ''' </summary>
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_DescriptionProperty, Value)
            End Set
        End Property
#End Region
#Region "RemarkActive"
        ''' <summary>
        ''' RemarkActive field backer.
        ''' </summary>
        Private Shared ReadOnly _RemarkActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategory) c.RemarkActive)
        ''' <summary>
        ''' Gets or sets RemarkActive.
        ''' </summary>
        Public Property RemarkActive As Boolean
            Get
                Return GetProperty(_RemarkActiveProperty)
            End Get
            Set(value As Boolean)
                ' The four flag setters matter beyond storage: CheckInactiveReferences looks at
                ' which of these fields are dirty when deciding whether to query for references.
                SetProperty(_RemarkActiveProperty, value)
            End Set
        End Property
#End Region
#Region "EmailActive"
        ''' <summary>
        ''' EmailActive field backer.
        ''' </summary>
        Private Shared ReadOnly _EmailActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategory) c.EmailActive)
        ''' <summary>
        ''' Gets or sets EmailActive.
        ''' </summary>
        Public Property EmailActive() As Boolean
            Get
                Return GetProperty(_EmailActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_EmailActiveProperty, value)
            End Set
        End Property
#End Region
#Region "TaskActive"
        ''' <summary>
        ''' TaskActive field backer.
        ''' </summary>
        Private Shared ReadOnly _TaskActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategory) c.TaskActive)
        ''' <summary>
        ''' Gets or sets TaskActive.
        ''' </summary>
        Public Property TaskActive As Boolean
            Get
                Return GetProperty(_TaskActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_TaskActiveProperty, value)
            End Set
        End Property
#End Region
#Region "PhoneCallActive"
        ''' <summary>
        ''' PhoneCallActive field backer.
        ''' </summary>
        Private Shared ReadOnly _PhoneCallActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategory) c.PhoneCallActive)
        ''' <summary>
        ''' Gets or sets PhoneCallActive.
        ''' </summary>
        Public Property PhoneCallActive() As Boolean
            Get
                Return GetProperty(_PhoneCallActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_PhoneCallActiveProperty, value)
            End Set
        End Property
#End Region
#End Region

#Region "Common"

        ''' <summary>
        ''' Add object-specific business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are registered first, then the duplicate-code rule for this table.
            MyBase.AddBusinessRules()

            ' Attaches NoDuplicatesAllowed to the Code property, handing it the table, the column
            ' that holds the code and the key column ActivityCategoryId, the same names GetObject
            ' uses in its lookup query; the last argument is passed as Nothing.
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[crm].[ActivityCategory]", "Code", "ActivityCategoryId", Nothing))
        End Sub

        ''' <summary>
        ''' Prevent direct creation of this object.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Retrives the object based on the name.
        ''' </summary>
        ''' <param name="code">Code of the object</param>
        ''' <returns>Specific object</returns>
        ''' <remarks></remarks>
        Public Shared Function GetObject(code As String) As ActivityCategory
            ' Looks up the key for a code with a parameterised scalar query; the code is sent as
            ' @Code rather than written into the SQL text, and the result is a nullable integer
            ' that the next check tests for a value.
            Dim id As Integer? = _
                ScalarCommand.Execute(Of Integer?)( _
                                      String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                    "                                                    WHERE {2} = @Code", _
                                                    "ActivityCategoryId", "[crm].[ActivityCategory]", "Code"), _
                                      "@Code", code)
            If (id.HasValue) Then
                ' Loading by key then goes through the generic base loader, so a code lookup and
                ' an id lookup end in the same fetch.
                Return CalvefenGeneralBusinessBase(Of ActivityCategory).GetObject(id.Value)
            Else
                ' An unknown code is reported as DoesNotExistException rather than returning
                ' Nothing, so callers must catch it.
                Throw New DoesNotExistException(GetType(ActivityCategory))
            End If
        End Function

#End Region

#Region "Data Access"

        ''' <inheritdoc/>
        Protected Overrides Sub DataPortal_Create()
            ' A new category gets its key from GetNextId before the base create logic runs; the
            ' merge procedure receives this value as @ActivityCategoryId and returns the stored
            ' key in the same parameter.
            MyBase.LoadProperty(_IdProperty, GetNextId())

            MyBase.DataPortal_Create()
        End Sub

        ''' <inheritdoc/>
        Protected Sub DataPortal_Fetch(criteria As SingleCriteria(Of ActivityCategory, Integer))

            ' Connections come from the shared company manager for the platform database and are
            ' released when the Using block ends.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getActivityCategory]"
                    ' criteria.Value is the integer key wrapped in SingleCriteria.
                    cmd.Parameters.AddWithValue("@ActivityCategoryId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' No row means the key does not exist; this throws instead of returning an
                        ' empty object, unlike ActivityCategoryDetailInfo, which only leaves
                        ' IsValid False.
                        If (Not dr.Read()) Then
                            Throw New DoesNotExistException(GetType(ActivityCategory))
                        End If

                        With dr
                            ' LoadProperty sets values without marking fields dirty, so a freshly
                            ' fetched object starts unchanged and CheckInactiveReferences sees no
                            ' flag edits.
                            MyBase.LoadProperty(_IdProperty, .GetInteger("ActivityCategoryId"))
                            MyBase.LoadProperty(_CodeProperty, .GetString("Code"))
                            MyBase.LoadProperty(_DescriptionProperty, .GetString("Description"))
                            MyBase.LoadProperty(_RemarkActiveProperty, .GetBoolean("RemarkActive"))
                            MyBase.LoadProperty(_EmailActiveProperty, .GetBoolean("EmailActive"))
                            MyBase.LoadProperty(_TaskActiveProperty, .GetBoolean("TaskActive"))
                            MyBase.LoadProperty(_PhoneCallActiveProperty, .GetBoolean("PhoneCallActive"))

                            ' The audit fields are inherited from the base class and set directly
                            ' from the CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn
                            ' columns.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <inheritdoc/>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share DoInsertUpdate because the merge procedure handles both; the
            ' TransactionScope attribute wraps each call, so an exception from the reference check
            ' or the SQL leaves the scope uncompleted.
            DoInsertUpdate()
        End Sub

        ''' <inheritdoc/>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <inheritdoc/>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Sub DataPortal_Delete(criteria As SingleCriteria(Of ActivityCategory, Integer))

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
               ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The delete is logged with the key before the stored procedure runs.
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteActivityCategory]"
                    With cmd
                        ' Only the key is sent; none of the object's loaded fields take part in
                        ' the delete.
                        .Parameters.AddWithValue("@ActivityCategoryId", criteria.Value)

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts or updates the data in the database.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub DoInsertUpdate()

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = _
                    ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Only rows that already exist are checked, and the check runs before the merge,
                ' so a HasReferencesException leaves the stored row unchanged; a new category
                ' skips the check and its flags are stored as given.
                If (Not IsNew) Then
                    CheckInactiveReferences()
                End If
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    Dim pId As SqlClient.SqlParameter
                    Dim pModified As SqlClient.SqlParameter
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeActivityCategory]"
                    With cmd
                        ' @ActivityCategoryId is InputOutput: it carries the current Id in and the
                        ' stored key back out, which the insert branch below reads.
                        pId = .Parameters.AddWithValue("@ActivityCategoryId", Id)
                        pId.Direction = ParameterDirection.InputOutput
                        ' @LastModifiedOn is an output parameter; the Date.Now given here lets
                        ' AddWithValue type it as a date, and the value read back afterwards comes
                        ' from the procedure.
                        pModified = .Parameters.AddWithValue("@LastModifiedOn", Date.Now())
                        pModified.Direction = ParameterDirection.Output
                        .Parameters.AddWithValue("@Code", Code)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@RemarkActive", RemarkActive)
                        .Parameters.AddWithValue("@EmailActive", EmailActive)
                        .Parameters.AddWithValue("@TaskActive", TaskActive)
                        .Parameters.AddWithValue("@PhoneCallActive", PhoneCallActive)

                        ' The current principal's user name is sent as the modifier, and the same
                        ' name later fills the in-memory audit fields.
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                        .ExecuteNonQuery()

                        ' Update object's properties with database values
                        If (IsNew) Then
                            ' For a new object the key returned by the procedure replaces the one
                            ' from GetNextId, and the creation time is taken from the same
                            ' returned timestamp as the modification time, so both match after the
                            ' first save.
                            MyBase.LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                            _CreatedBy = Security.Principal.CurrentPrincipal().UserName
                            _CreationDateTime = Convert.ToDateTime(pModified.Value)
                        End If
                        _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName
                        _LastModifiedDateTime = Convert.ToDateTime(pModified.Value)

                        ' The IsNew test picks Add for a first save and Edit otherwise, so each
                        ' save writes exactly one log entry.
                        Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region " ILockableObject "

        ''' <summary>
        ''' These private interface implementations give the lock the key as its identity and the
        ''' code as its description, and they are reachable only through ILockableObject.
        ''' </summary>
        Private ReadOnly Property LockableObjectId() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property LockableObjectDescription() As String Implements ILockableObject.Description
            Get
                Return Code
            End Get
        End Property

#End Region

#Region "Extra Methods"
        Private Sub CheckInactiveReferences()
            Dim Query As String = String.Empty
            ' A check is needed only when at least one flag was changed in this edit and now reads
            ' False; switching a flag on, or saving with no flag change, leaves Query empty and
            ' skips the database call.
            If (FieldManager.IsFieldDirty(_RemarkActiveProperty) AndAlso RemarkActive = False) OrElse (FieldManager.IsFieldDirty(_EmailActiveProperty) AndAlso EmailActive = False) OrElse _
                (FieldManager.IsFieldDirty(_TaskActiveProperty) AndAlso TaskActive = False) OrElse (FieldManager.IsFieldDirty(_PhoneCallActiveProperty) AndAlso PhoneCallActive = False) Then
                ' The query calls [cm].[CategoryReference] with five named parameters whose values
                ' HasReferencesCommand binds when it runs.
                Query = String.Format("SELECT * FROM {0}" & vbCrLf &
                                       "                ({1}," & vbCrLf &
                                       "                {2}," & vbCrLf &
                                       "                {3}," & vbCrLf &
                                       "                {4}," & vbCrLf &
                                       "                {5})", "[cm].[CategoryReference]", "@CategoryId", "@CheckRemark", "@CheckEmail",
                                       "@CheckTask", "@CheckPhoneCall")
            End If
            If Not String.IsNullOrEmpty(Query) Then
                ' Example: RemarkActive goes from True to False while EmailActive was already
                ' False and untouched; the check runs because of the remark flag, and
                ' GetReferences sends both CheckRemark and CheckEmail as True, because it negates
                ' every current flag rather than only the changed one.
                Dim referenceCheck As HasReferencesCommand = GetReferences(Query)
                If (referenceCheck.HasReferences) Then
                    ' The exception carries the formatted list of references and ends
                    ' DoInsertUpdate before the merge command is built.
                    Throw New HasReferencesException(FormatErrorMessage("Priority", "inactive", referenceCheck.Results))
                End If
            End If
        End Sub

        Private Function GetReferences(query As String) As HasReferencesCommand
            ' Each Check argument is the negation of its flag, so only activity types that are
            ' switched off are asked about.
            Dim R = New HasReferencesCommand(query, Me.Id, Not RemarkActive, Not EmailActive, _
                                             Not TaskActive, Not PhoneCallActive)
            ' The command runs through the data portal, and the returned instance is kept because
            ' that is the one whose Results were filled.
            R = DataPortal.Execute(R)
            Return R
        End Function

        ''' <summary>
        ''' Builds a multi-line message: a header naming the record type and the state, then one
        ''' indented line per reference in the form "PropertyType in ObjectType"; with an empty list
        ''' only the header and its line break remain.
        ''' </summary>
        Private Shared Function FormatErrorMessage(ByVal RecordType As String, Activity As String, Results As List(Of ReferenceRecord)) As String
            Dim Msg As StringBuilder = New StringBuilder()
            Msg.Append("Cannot mark this '")
            Msg.Append(RecordType)
            Msg.Append("' record as ")
            Msg.Append(Activity)
            Msg.Append(" as it is referenced in the following places.")
            Msg.AppendLine()
            For Each Record As ReferenceRecord In Results
                Msg.Append(String.Format("{0}{1}", "     ", Record.PropertyType))
                Msg.Append(" in ")
                Msg.Append(Record.ObjectType)
                Msg.AppendLine()
            Next
            Return Msg.ToString()
        End Function

        ''' <summary>
        ''' Holds one row of the reference query and is marked Serializable because the serializable
        ''' command keeps a list of these.
        ''' </summary>
        <Serializable()> Private Class ReferenceRecord
            Private _objectType As String
            Private _propertyType As String

            Public ReadOnly Property ObjectType As String
                Get
                    Return _objectType
                End Get
            End Property

            Public ReadOnly Property PropertyType As String
                Get
                    Return _propertyType
                End Get
            End Property

            Public Sub New(objectType As String, propertyType As String)
                _objectType = objectType
                _propertyType = propertyType
            End Sub
        End Class

        ''' <summary>
        ''' Carries the query text, the category key and the four check flags into
        ''' DataPortal_Execute and brings the matching rows back in Results.
        ''' </summary>
        <Serializable()> Private Class HasReferencesCommand
            Inherits CommandBase


            Dim _Query As String
            Dim _Id As Integer
            Dim _checkRemark As Boolean = False
            Dim _checkEmail As Boolean = False
            Dim _checkTask As Boolean = False
            Dim _checkPhoneCall As Boolean = False

            ''' <summary>
            ''' The list is created along with the command, so Results is never Nothing and is empty
            ''' before execution.
            ''' </summary>
            Dim _results As New List(Of ReferenceRecord)

            Public Sub New(Query As String, Id As Integer, CheckRemark As Boolean, CheckEmail As Boolean, CheckTask As Boolean, CheckPhoneCall As Boolean)
                _Query = Query
                _Id = Id
                _checkRemark = CheckRemark
                _checkEmail = CheckEmail
                _checkTask = CheckTask
                _checkPhoneCall = CheckPhoneCall
            End Sub

            Public ReadOnly Property Results() As List(Of ReferenceRecord)
                Get
                    Return _results
                End Get
            End Property

            Public ReadOnly Property HasReferences As Boolean
                Get
                    ' True when the query returned at least one row; zero rows let the save go on.
                    Return _results.Count >= 1
                End Get
            End Property

            Protected Overrides Sub DataPortal_Execute()
                Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        cmd.CommandText = _Query
                        ' These parameter names must match the placeholders that
                        ' CheckInactiveReferences writes into the query; @CategoryId is the
                        ' category's own key.
                        cmd.Parameters.AddWithValue("@CategoryId", _Id)
                        cmd.Parameters.AddWithValue("@CheckRemark", _checkRemark)
                        cmd.Parameters.AddWithValue("@CheckEmail", _checkEmail)
                        cmd.Parameters.AddWithValue("@CheckTask", _checkTask)
                        cmd.Parameters.AddWithValue("@CheckPhoneCall", _checkPhoneCall)

                        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            Do While dr.Read
                                ' Each returned row becomes one ReferenceRecord, read by the
                                ' column names ObjectType and PropertyType.
                                Results.Add(New ReferenceRecord(dr.GetString("ObjectType"), dr.GetString("PropertyType")))
                            Loop
                        End Using
                    End Using
                End Using
            End Sub
        End Class

#End Region

    End Class
End Namespace
