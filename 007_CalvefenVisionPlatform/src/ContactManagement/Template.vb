' Defines the contact management template as an editable CSLA business object, plus a read-only
' detail view, a light read-only row type and a list of those rows, all over the
' [crm].[ContactManagementTemplate] table. Template loads through a stored procedure and saves new
' and existing rows through one merge procedure inside a transaction scope. It writes an
' application log entry for each add, update and delete. TemplateDetailInfo reads one row by key
' with a parameterized query. TemplateInfoList reads the whole table, or only the rows changed
' since a given time, and turns each row into a TemplateInfo child through the data portal. Every
' class maps the same column names by hand, so a column rename has to be made in each fetch.
#Region " Imports "

Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

#End Region

Namespace ContactManagement

    ''' <summary>
    ''' Editable template record. Each value lives in a CSLA managed property, so SetProperty can
    ''' drive change tracking and rule checks, while the data access methods use LoadProperty to
    ''' fill values without those side effects.
    ''' </summary>
    <Serializable()> _
    Public Class Template : Inherits CalvefenBusinessBase(Of Template)
        Implements ILockableObject

#Region " Business Methods "

        ''' <summary>
        ''' Id has no setter. It changes only through LoadProperty: at creation from GetNextId, on
        ''' fetch, and after an insert from the key the merge procedure returns.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Code and Description are both required and length-limited by attributes, to 25 and 50
        ''' characters. Code must also pass the duplicate check added in AddBusinessRules.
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

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the template body. Unlike Code and Description it carries no required or length
        ''' attribute, so whatever it holds is passed as is to the merge procedure.
        ''' </summary>
        Private Shared ReadOnly _TextHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TextHTML)
        Public Property TextHTML() As String
            Get
                Return GetProperty(_TextHTMLProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TextHTMLProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The five Boolean flags from here on are each read from and written to a column of the
        ''' same name and carry no rules of their own.
        ''' </summary>
        Private Shared ReadOnly _CaseFileActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFileActive)
        Public Property CaseFileActive() As Boolean
            Get
                Return GetProperty(_CaseFileActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CaseFileActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _RemarkActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RemarkActive)
        Public Property RemarkActive() As Boolean
            Get
                Return GetProperty(_RemarkActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_RemarkActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EmailActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EmailActive)
        Public Property EmailActive() As Boolean
            Get
                Return GetProperty(_EmailActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EmailActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PhoneCallActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PhoneCallActive)
        Public Property PhoneCallActive() As Boolean
            Get
                Return GetProperty(_PhoneCallActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PhoneCallActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TaskActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TaskActive)
        Public Property TaskActive() As Boolean
            Get
                Return GetProperty(_TaskActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_TaskActiveProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Base rules are added first, then Code is checked for duplicates. The check is given the
        ''' table, the Code column to compare and ContactManagementTemplateId as the table's key
        ''' column.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, _
                New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, _
                                                        "[crm].[ContactManagementTemplate]", _
                                                        "Code", _
                                                        "ContactManagementTemplateId"))

        End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The Id is assigned before the base create runs, so a new object already carries a key.
        ''' DoInsertUpdate sends that key to the merge procedure and replaces it with whatever the
        ''' procedure hands back.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one template through the get procedure. A missing row raises DoesNotExistException
        ''' rather than leaving an empty object, unlike TemplateDetailInfo. The audit fields are
        ''' filled by direct assignment because they are not managed properties.
        ''' </summary>
        Protected Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Template, Integer))

            Using CTX = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CTX.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getContactManagementTemplate]"
                    cmd.Parameters.AddWithValue("@ContactManagementTemplateId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If dr.Read = False Then
                            Throw New DoesNotExistException(GetType(Template))
                        End If
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("ContactManagementTemplateId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_TextHTMLProperty, .GetString("TextHTML"))
                            LoadProperty(_CaseFileActiveProperty, .GetBoolean("CaseFileActive"))
                            LoadProperty(_RemarkActiveProperty, .GetBoolean("RemarkActive"))
                            LoadProperty(_EmailActiveProperty, .GetBoolean("EmailActive"))
                            LoadProperty(_PhoneCallActiveProperty, .GetBoolean("PhoneCallActive"))
                            LoadProperty(_TaskActiveProperty, .GetBoolean("TaskActive"))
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
        ''' Insert and update share DoInsertUpdate under a TransactionScope, so the merge call and
        ''' everything after it, including the log call, run inside the ambient transaction.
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
        ''' Deletes by the key in the criteria, not by this object's Id. It has no Transactional
        ''' attribute, so the delete procedure and the log write are not wrapped in a transaction
        ''' scope here.
        ''' </summary>
        Protected Sub DataPortal_Delete(ByVal criteria As Csla.SingleCriteria(Of Template, Integer))

            Using CTX = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CTX.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteContactManagementTemplate]"

                    With cmd
                        .Parameters.AddWithValue("@ContactManagementTemplateId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
                ' The log entry is written after the delete procedure runs, using the Id from the
                ' criteria.
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)
            End Using

        End Sub

        ''' <summary>
        ''' Shared save path for new and existing rows: one merge procedure decides between insert
        ''' and update. IsNew, still True while the data portal runs an insert, selects which audit
        ''' fields are set and which log action is written.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using CTX = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CTX.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeContactManagementTemplate]"

                    With cmd
                        ' The key goes in as this object's Id and comes back as the stored key,
                        ' which is why the direction is InputOutput.
                        Dim pId As SqlParameter = .Parameters.AddWithValue("@ContactManagementTemplateId", Id) : pId.Direction = ParameterDirection.InputOutput
                        ' The timestamp parameter is output only, so DateTime.Now is not sent to
                        ' the procedure. It only lets AddWithValue type the parameter as a date
                        ' and time, and the value read back is the procedure's own timestamp.
                        Dim pDateTimeStamp As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", DateTime.Now) : pDateTimeStamp.Direction = ParameterDirection.Output
                        .Parameters.AddWithValue("@Code", Code)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@TextHTML", TextHTML)
                        .Parameters.AddWithValue("@CaseFileActive", CaseFileActive)
                        .Parameters.AddWithValue("@RemarkActive", RemarkActive)
                        .Parameters.AddWithValue("@EmailActive", EmailActive)
                        .Parameters.AddWithValue("@PhoneCallActive", PhoneCallActive)
                        .Parameters.AddWithValue("@TaskActive", TaskActive)
                        ' The modifying user is the current principal's name, the same name later
                        ' copied into the audit fields.
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                        .ExecuteNonQuery()

                        ' On insert the creation fields take the same returned timestamp as the
                        ' modification fields, so a new record shows identical created and
                        ' modified times.
                        If IsNew Then
                            ' The key returned by the procedure replaces the one assigned in
                            ' DataPortal_Create.
                            LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                            _CreatedBy = Security.Principal.CurrentPrincipal.UserName
                            _CreationDateTime = Convert.ToDateTime(pDateTimeStamp.Value)
                        End If
                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        _LastModifiedDateTime = Convert.ToDateTime(pDateTimeStamp.Value)

                        ' IsNew is read again before the data portal marks the object old, so an
                        ' insert logs Add and an update logs Update. Both use the Id as it stands
                        ' after the procedure returned.
                        Admin.ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, _
                                                Core.Enumerations.ApplicationLogAction.Add, _
                                                Core.Enumerations.ApplicationLogAction.Update))
                    End With

                End Using
            End Using

        End Sub

#End Region

#Region " Shared Factory Methods "


#End Region

#Region " ILockableObject Implementation "

        ''' <summary>
        ''' Private explicit implementations expose Description and Id to ILockableObject callers
        ''' without adding public members. Each simply forwards to the public property.
        ''' </summary>
        Private ReadOnly Property Description1() As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property Id1() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Read-only single-row view of a template, loaded by key through GetObject. It carries the
    ''' same columns as Template but no audit fields.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TemplateDetailInfo : Inherits CalvefenReadOnlyBase(Of TemplateDetailInfo)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TextHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TextHTML)
        Public ReadOnly Property TextHTML() As String
            Get
                Return GetProperty(_TextHTMLProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFileActive)
        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return GetProperty(_CaseFileActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarkActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.RemarkActive)
        Public ReadOnly Property RemarkActive() As Boolean
            Get
                Return GetProperty(_RemarkActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _EmailActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EmailActive)
        Public ReadOnly Property EmailActive() As Boolean
            Get
                Return GetProperty(_EmailActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _PhoneCallActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PhoneCallActive)
        Public ReadOnly Property PhoneCallActive() As Boolean
            Get
                Return GetProperty(_PhoneCallActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaskActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TaskActive)
        Public ReadOnly Property TaskActive() As Boolean
            Get
                Return GetProperty(_TaskActiveProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Goes through the data portal with the key wrapped in a single-value criteria, which
        ''' routes to the DataPortal_Fetch below.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As TemplateDetailInfo
            Return DataPortal.Fetch(Of TemplateDetailInfo)(New SingleCriteria(Of TemplateDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Reads the row with plain SQL rather than the get procedure. The table and key column
        ''' names are formatted in as fixed text, and only the key value is a parameter. If no row
        ''' matches, nothing is loaded and the object keeps its initial values, so Id reads 0
        ''' instead of an exception being raised.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TemplateDetailInfo, Integer))

            Using CTX = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CTX.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TemplateId", _
                                                    "[crm].[ContactManagementTemplate]", _
                                                    "ContactManagementTemplateId")
                    cmd.Parameters.AddWithValue("@TemplateId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            If .Read Then
                                LoadProperty(_IdProperty, .GetInteger("ContactManagementTemplateId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_TextHTMLProperty, .GetString("TextHTML"))
                                LoadProperty(_CaseFileActiveProperty, .GetBoolean("CaseFileActive"))
                                LoadProperty(_RemarkActiveProperty, .GetBoolean("RemarkActive"))
                                LoadProperty(_EmailActiveProperty, .GetBoolean("EmailActive"))
                                LoadProperty(_PhoneCallActiveProperty, .GetBoolean("PhoneCallActive"))
                                LoadProperty(_TaskActiveProperty, .GetBoolean("TaskActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lightweight read-only row used as the item type of TemplateInfoList. It keeps values in
    ''' plain fields instead of managed properties and is filled from a reader the list has already
    ''' positioned.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TemplateInfo : Inherits CalvefenReadOnlyBase(Of TemplateInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Each field holds the column named in its trailing comment. It is copied once in
        ''' Child_Fetch and not changed afterwards.
        ''' </summary>
        Private _Id As Integer                          '   [ContactManagementTemplateId]
        Private _Code As String                         '   [Code]
        Private _Description As String                  '   [Description]
        Private _TextHTML As String                     '   [TextHTML]
        Private _CaseFileActive As Boolean              '   [CaseFileActive]
        Private _RemarkActive As Boolean                '   [RemarkActive]
        Private _EmailActive As Boolean                 '   [EmailActive]
        Private _PhoneCallActive As Boolean             '   [PhoneCallActive]
        Private _TaskActive As Boolean                  '   [TaskActive]

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property TextHTML() As String
            Get
                Return _TextHTML
            End Get
        End Property

        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return _CaseFileActive
            End Get
        End Property

        Public ReadOnly Property RemarkActive() As Boolean
            Get
                Return _RemarkActive
            End Get
        End Property

        Public ReadOnly Property EmailActive() As Boolean
            Get
                Return _EmailActive
            End Get
        End Property

        Public ReadOnly Property PhoneCallActive() As Boolean
            Get
                Return _PhoneCallActive
            End Get
        End Property

        Public ReadOnly Property TaskActive() As Boolean
            Get
                Return _TaskActive
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly, such as TemplateInfoList, can build items. The
        ''' reader passes through FetchChild to Child_Fetch and must already be on the row to read,
        ''' since neither method calls Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TemplateInfo
            Return DataPortal.FetchChild(Of TemplateInfo)(New Object() {dr})
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ContactManagementTemplateId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _TextHTML = .GetString("TextHTML")
                _CaseFileActive = .GetBoolean("CaseFileActive")
                _RemarkActive = .GetBoolean("RemarkActive")
                _EmailActive = .GetBoolean("EmailActive")
                _PhoneCallActive = .GetBoolean("PhoneCallActive")
                _TaskActive = .GetBoolean("TaskActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of TemplateInfo items over the whole template table, or over only the rows
    ''' changed since a given time.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TemplateInfoList : Inherits CalvefenReadOnlyListBase(Of TemplateInfoList, TemplateInfo)

#Region " Business Methods "
#End Region

#Region " Factory Methods "


        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The parameterless fetch passes a criteria holding Nothing. The overload below treats
        ''' that as no date filter and so reads every row.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of TemplateInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TemplateInfoList, Nullable(Of DateTime)))
            ' The list is opened for writing and change events are switched off, so the Add calls
            ' below can add to the list without raising one event per row. Both settings are
            ' restored once the reader is done.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[crm].[ContactManagementTemplate]")

                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row before TemplateInfo.GetObject copies it,
                        ' so every row becomes exactly one item, in the order the query returns
                        ' them.
                        While edr.Read
                            Me.Add(TemplateInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            RaiseListChangedEvents = True
            IsReadOnly = True
        End Sub

#End Region

    End Class

End Namespace
