' Holds the single set of contact-management defaults: integer ids for status, priority and
' category of case files, remarks, emails, phone calls and tasks, ids for source, category and
' process of leads and opportunities, and six auto-number settings. GetObject checks permission
' and goes through the CSLA data portal to DataPortal_Fetch. That method reads one row from the
' [crm].[DefaultsExpanded] view and then loads each auto-number separately. Rules registered in
' AddBusinessRules check the ids, with IsValidCategory serving all four activity category
' properties. On save, DataPortal_Update passes each changed value to the [crm].[mergeDefault]
' stored procedure through SaveDefault, inside one transaction scope. Create and delete both
' throw.
Imports System.Security
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.ContactManagement.Transaction
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation

Namespace ContactManagement
''' <summary>
''' Serializable so the CSLA data portal can move the object between client and server. The object
''' is fetched and updated but never created or deleted. It implements ILockableObject through the
''' private LockableId and the fixed Description at the end of the class.
''' </summary>
<Serializable()> _
Public Class Defaults
    Inherits CalvefenBusinessBase(Of Defaults)
    Implements ILockableObject


#Region "Business Properties"

    ''' <summary>
    ''' No method in this class loads a value into Id, yet LockableId and the application log entry
    ''' written in DataPortal_Update both report it.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' The auto-number properties are filled after the defaults row is read, each by its own
    ''' lookup. DataPortal_Update does not pass them to SaveDefault, so FieldManager.UpdateChildren
    ''' is the only step there that can reach them.
    ''' </summary>
    Private Shared ReadOnly _CaseFileNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.CaseFileNumber)

    Public Property CaseFileNumber() As Common.TransactionAutoNumber
        Get
            Return GetProperty(_CaseFileNumberProperty)
        End Get
        Set(ByVal value As Common.TransactionAutoNumber)
            SetProperty(_CaseFileNumberProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Remark, email, phone call and task numbers all come from the same table and column in
    ''' DataPortal_Fetch. Only the type name passed with each lookup tells them apart.
    ''' </summary>
    Private Shared ReadOnly _RemarkNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.RemarkNumber)

    Public Property RemarkNumber() As Common.TransactionAutoNumber
        Get
            Return GetProperty(_RemarkNumberProperty)
        End Get
        Set(ByVal value As Common.TransactionAutoNumber)
            SetProperty(_RemarkNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EmailNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.EmailNumber)

    Public Property EmailNumber() As Common.TransactionAutoNumber
        Get
            Return GetProperty(_EmailNumberProperty)
        End Get
        Set(ByVal value As Common.TransactionAutoNumber)
            SetProperty(_EmailNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PhoneCallNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.PhoneCallNumber)

    Public Property PhoneCallNumber() As Common.TransactionAutoNumber
        Get
            Return GetProperty(_PhoneCallNumberProperty)
        End Get
        Set(ByVal value As Common.TransactionAutoNumber)
            SetProperty(_PhoneCallNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaskNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.TaskNumber)

    Public Property TaskNumber() As Common.TransactionAutoNumber
        Get
            Return GetProperty(_TaskNumberProperty)
        End Get
        Set(ByVal value As Common.TransactionAutoNumber)
            SetProperty(_TaskNumberProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Loaded with the literal key "Sale" and the Code column of [crm].[Sale], not with a type name
    ''' like the other auto-numbers.
    ''' </summary>
    Private Shared ReadOnly _SaleNumberProperty As PropertyInfo(Of Common.TransactionAutoNumber) = RegisterProperty(Of Common.TransactionAutoNumber)(Function(c) c.SaleNumber)

    Public Property SaleNumber() As Common.TransactionAutoNumber
        Get
            Return GetProperty(_SaleNumberProperty)
        End Get
        Set(ByVal value As Common.TransactionAutoNumber)
            SetProperty(_SaleNumberProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Each integer default below is loaded through Integer.TryParse in DataPortal_Fetch. A column
    ''' that is empty or not numeric therefore arrives here as 0.
    ''' </summary>
    Private Shared ReadOnly _CaseFileStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CaseFileStatus)

    Public Property CaseFileStatus() As Integer
        Get
            Return GetProperty(_CaseFileStatusProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CaseFileStatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CaseFilePriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CaseFilePriority)

    Public Property CaseFilePriority() As Integer
        Get
            Return GetProperty(_CaseFilePriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CaseFilePriorityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the case-file category even though its name has no CaseFile prefix. It is read from
    ''' the CaseFileCategory column and saved under the CASE_FILE_CATEGORY key. Changing it re-runs
    ''' the case-file status and priority rules.
    ''' </summary>
    Private Shared ReadOnly _CategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Category)

    Public Property Category() As Integer
        Get
            Return GetProperty(_CategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_CategoryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The remark, email, phone call and task groups below follow one pattern. Status and priority
    ''' are checked by the shared activity rules, and category is checked by IsValidCategory using
    ''' the property name.
    ''' </summary>
    Private Shared ReadOnly _RemarkStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemarkStatus)

    Public Property RemarkStatus() As Integer
        Get
            Return GetProperty(_RemarkStatusProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_RemarkStatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _RemarkPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemarkPriority)

    Public Property RemarkPriority() As Integer
        Get
            Return GetProperty(_RemarkPriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_RemarkPriorityProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _RemarkCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RemarkCategory)

    Public Property RemarkCategory() As Integer
        Get
            Return GetProperty(_RemarkCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_RemarkCategoryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EmailStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailStatus)

    Public Property EmailStatus() As Integer
        Get
            Return GetProperty(_EmailStatusProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_EmailStatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EmailPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailPriority)

    Public Property EmailPriority() As Integer
        Get
            Return GetProperty(_EmailPriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_EmailPriorityProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EmailCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EmailCategory)

    Public Property EmailCategory() As Integer
        Get
            Return GetProperty(_EmailCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_EmailCategoryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PhoneCallStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PhoneCallStatus)

    Public Property PhoneCallStatus() As Integer
        Get
            Return GetProperty(_PhoneCallStatusProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PhoneCallStatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PhoneCallPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PhoneCallPriority)

    Public Property PhoneCallPriority() As Integer
        Get
            Return GetProperty(_PhoneCallPriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PhoneCallPriorityProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PhoneCallCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PhoneCallCategory)

    Public Property PhoneCallCategory() As Integer
        Get
            Return GetProperty(_PhoneCallCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PhoneCallCategoryProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaskStatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaskStatus)

    Public Property TaskStatus() As Integer
        Get
            Return GetProperty(_TaskStatusProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaskStatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaskPriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaskPriority)

    Public Property TaskPriority() As Integer
        Get
            Return GetProperty(_TaskPriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaskPriorityProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaskCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaskCategory)

    Public Property TaskCategory() As Integer
        Get
            Return GetProperty(_TaskCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaskCategoryProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The lead and opportunity groups get the same three sales rules. The two groups are loaded
    ''' and saved under separate keys.
    ''' </summary>
    Private Shared ReadOnly _LeadSalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadSalesSource)

    Public Property LeadSalesSource() As Integer
        Get
            Return GetProperty(_LeadSalesSourceProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LeadSalesSourceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _LeadSalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadSalesCategory)

    Public Property LeadSalesCategory() As Integer
        Get
            Return GetProperty(_LeadSalesCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LeadSalesCategoryProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _LeadSalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadSalesProcess)

    Public Property LeadSalesProcess() As Integer
        Get
            Return GetProperty(_LeadSalesProcessProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_LeadSalesProcessProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _OpportunitySalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunitySalesSource)

    Public Property OpportunitySalesSource() As Integer
        Get
            Return GetProperty(_OpportunitySalesSourceProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_OpportunitySalesSourceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _OpportunitySalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunitySalesCategory)

    Public Property OpportunitySalesCategory() As Integer
        Get
            Return GetProperty(_OpportunitySalesCategoryProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_OpportunitySalesCategoryProperty, value)
        End Set
    End Property


    Private Shared ReadOnly _OpportunitySalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunitySalesProcess)

    Public Property OpportunitySalesProcess() As Integer
        Get
            Return GetProperty(_OpportunitySalesProcessProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_OpportunitySalesProcessProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defers entirely to the base class's per-property write check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Calls the base rules first and then registers one rule per default property. The mapping of
    ''' each property to its rule decides which validation runs when a value is set through its
    ''' property setter.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Case-file rules come from CommonRules, unlike the activity categories, which use the
        ' local IsValidCategory.
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidCaseFileCategory, _CategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidCaseFilePriority, _CaseFilePriorityProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidCaseFileStatus, _CaseFileStatusProperty)
        ' Makes a change to Category re-check the status and priority rules too. Without this, a
        ' stale broken or passing state could remain on those two properties after the category
        ' changes.
        ValidationRules.AddDependentProperty(_CategoryProperty, _CaseFileStatusProperty)
        ValidationRules.AddDependentProperty(_CategoryProperty, _CaseFilePriorityProperty)

        ' The same delegate is registered for four properties. IsValidCategory works out which
        ' property it is checking from e.PropertyName, so a new activity category property needs a
        ' rule line here and a matching Case in that method.
        ValidationRules.AddRule(Of Defaults)(AddressOf IsValidCategory, _RemarkCategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityPriority, _RemarkPriorityProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityStatus, _RemarkStatusProperty)


        'Email
        ValidationRules.AddRule(Of Defaults)(AddressOf IsValidCategory, _EmailCategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityPriority, _EmailPriorityProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityStatus, _EmailStatusProperty)

        'Phone Call 
        ValidationRules.AddRule(Of Defaults)(AddressOf IsValidCategory, _PhoneCallCategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityPriority, _PhoneCallPriorityProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityStatus, _PhoneCallStatusProperty)

        'Tasks 
        ValidationRules.AddRule(Of Defaults)(AddressOf IsValidCategory, _TaskCategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityPriority, _TaskPriorityProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidActivityStatus, _TaskStatusProperty)

        ' Lead and opportunity sales fields share identical rules, registered once per group.
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidSalesSource, _LeadSalesSourceProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidSalesCategory, _LeadSalesCategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidSalesProcess, _LeadSalesProcessProperty)

        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidSalesSource, _OpportunitySalesSourceProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidSalesCategory, _OpportunitySalesCategoryProperty)
        ValidationRules.AddRule(Of Object)(AddressOf CommonRules.ValidSalesProcess, _OpportunitySalesProcessProperty)
    End Sub

    ''' <summary>
    ''' The rule reads the value to check by name, so one method serves RemarkCategory,
    ''' EmailCategory, PhoneCallCategory and TaskCategory. Zero means no default is chosen and
    ''' passes. Otherwise the category is looked up, and it must exist and be valid. It must also be
    ''' enabled for the activity the property belongs to. Example: with RemarkCategory = 7, if
    ''' category 7 exists and is valid but RemarkActive is False, the rule fails with "Category
    ''' cannot be used on this activity".
    ''' </summary>
    Private Shared Function IsValidCategory(target As Defaults, e As Csla.Validation.RuleArgs) As Boolean

        ' CallByName is late-bound. If a property is renamed without updating the rule
        ' registration and the Case labels below, the failure appears at run time rather than at
        ' compile time.
        Dim categoryId As Integer = Convert.ToInt32(CallByName(target, e.PropertyName, CallType.Get))

        ' 0 is also what DataPortal_Fetch loads for an empty or non-numeric column, so such a row
        ' passes this rule.
        If categoryId = 0 Then
            Return True
        End If

        ' A lookup is made on every evaluation of the rule for a non-zero id.
        Dim category As ActivityCategoryDetailInfo = ActivityCategoryDetailInfo.GetObject(categoryId)

        If category Is Nothing OrElse Not category.IsValid Then
            e.Description = "Invalid category assigned"
            Return False
        End If

        ' The description is set before the flag is checked because it is only shown when the rule
        ' returns False. Every False result from the Select below then carries this message.
        e.Description = "Category cannot be used on this activity"

        Select Case e.PropertyName
            Case "RemarkCategory"
                Return category.RemarkActive
            Case "EmailCategory"
                Return category.EmailActive
            Case "PhoneCallCategory"
                Return category.PhoneCallActive
            Case "TaskCategory"
                Return category.TaskActive
            ' Any property name not listed is accepted without checking the activity flag.
            Case Else
                Return True
        End Select

    End Function

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Private so that instances come only from the data portal, through GetObject.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Either CanEdit or CanAccess is enough to proceed. The exception message names the "Edit"
    ''' action whichever check failed. Fetch is called with no criteria, so it reaches the
    ''' parameterless DataPortal_Fetch.
    ''' </summary>
    Public Shared Function GetObject() As Defaults

        If Not (CanEdit() OrElse CanAccess()) Then
            Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
        End If

        Return DataPortal.Fetch(Of Defaults)()
    End Function

    ''' <summary>
    ''' There is no way to create a new Defaults; the object exists only as the stored row.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
        Throw New System.NotImplementedException("Cannot create this object")
    End Sub

    Private Sub DataPortal_Fetch()

        ' The connection comes from the platform connection type. The command, reader and
        ' connection are all disposed before the auto-numbers are loaded below.
        Using connection As ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = connection.Connection.CreateCommand

                cm.CommandType = CommandType.Text
                ' Selects every row of the view, but only the first row is read.
                cm.CommandText = String.Format("SELECT * FROM {0}", "[crm].[DefaultsExpanded]")

                Using Reader As New Data.ExtendedSafeDataReader(cm.ExecuteReader())

                    ' An empty view means there are no defaults, which is reported as
                    ' DoesNotExistException rather than returning blank values.
                    If Not Reader.Read() Then
                        Throw New DoesNotExistException(Me.GetType)
                    End If


                    ' One variable is reused for every column. This is safe because
                    ' Integer.TryParse resets it to 0 when parsing fails. Example: "12" loads 12,
                    ' while "abc", an empty string or Nothing loads 0 instead of the previous
                    ' column's value.
                    Dim output As Integer


                    ' LoadProperty sets the field without running rules or authorization and
                    ' without marking it dirty. A freshly fetched object therefore saves nothing
                    ' until a property is changed through its setter.
                    Integer.TryParse(Reader.GetString("CaseFileStatus"), output)
                    LoadProperty(_CaseFileStatusProperty, output)

                    Integer.TryParse(Reader.GetString("CaseFilePriority"), output)
                    LoadProperty(_CaseFilePriorityProperty, output)

                    ' The column name CaseFileCategory differs from the property it fills,
                    ' _CategoryProperty.
                    Integer.TryParse(Reader.GetString("CaseFileCategory"), output)
                    LoadProperty(_CategoryProperty, output)

                    Integer.TryParse(Reader.GetString("RemarkStatus"), output)
                    LoadProperty(_RemarkStatusProperty, output)

                    Integer.TryParse(Reader.GetString("RemarkPriority"), output)
                    LoadProperty(_RemarkPriorityProperty, output)

                    Integer.TryParse(Reader.GetString("RemarkCategory"), output)
                    LoadProperty(_RemarkCategoryProperty, output)

                    Integer.TryParse(Reader.GetString("EmailStatus"), output)
                    LoadProperty(_EmailStatusProperty, output)

                    Integer.TryParse(Reader.GetString("EmailPriority"), output)
                    LoadProperty(_EmailPriorityProperty, output)

                    Integer.TryParse(Reader.GetString("EmailCategory"), output)
                    LoadProperty(_EmailCategoryProperty, output)

                    Integer.TryParse(Reader.GetString("PhoneCallStatus"), output)
                    LoadProperty(_PhoneCallStatusProperty, output)

                    Integer.TryParse(Reader.GetString("PhoneCallPriority"), output)
                    LoadProperty(_PhoneCallPriorityProperty, output)

                    Integer.TryParse(Reader.GetString("PhoneCallCategory"), output)
                    LoadProperty(_PhoneCallCategoryProperty, output)

                    Integer.TryParse(Reader.GetString("TaskStatus"), output)
                    LoadProperty(_TaskStatusProperty, output)

                    Integer.TryParse(Reader.GetString("TaskPriority"), output)
                    LoadProperty(_TaskPriorityProperty, output)

                    Integer.TryParse(Reader.GetString("TaskCategory"), output)
                    LoadProperty(_TaskCategoryProperty, output)

                    Integer.TryParse(Reader.GetString("LeadSalesSource"), output)
                    LoadProperty(_LeadSalesSourceProperty, output)

                    Integer.TryParse(Reader.GetString("LeadSalesCategory"), output)
                    LoadProperty(_LeadSalesCategoryProperty, output)


                    Integer.TryParse(Reader.GetString("LeadSalesProcess"), output)
                    LoadProperty(_LeadSalesProcessProperty, output)

                    Integer.TryParse(Reader.GetString("OpportunitySalesSource"), output)
                    LoadProperty(_OpportunitySalesSourceProperty, output)

                    Integer.TryParse(Reader.GetString("OpportunitySalesCategory"), output)
                    LoadProperty(_OpportunitySalesCategoryProperty, output)


                    Integer.TryParse(Reader.GetString("OpportunitySalesProcess"), output)
                    LoadProperty(_OpportunitySalesProcessProperty, output)


                End Using
            End Using
        End Using

        ' Load auto numbers
        LoadProperty(_CaseFileNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(CaseFile).Name, "[crm].[CaseFile]", "CaseFileNumber"))
        ' Remark, Email, PhoneCall and Task all share [crm].[Activity].ActivityNumber. The type
        ' name passed first is what distinguishes them.
        LoadProperty(_RemarkNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Remark).Name, "[crm].[Activity]", "ActivityNumber"))
        LoadProperty(_EmailNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Email).Name, "[crm].[Activity]", "ActivityNumber"))
        LoadProperty(_PhoneCallNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(PhoneCall).Name, "[crm].[Activity]", "ActivityNumber"))
        LoadProperty(_TaskNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber(GetType(Task).Name, "[crm].[Activity]", "ActivityNumber"))
        LoadProperty(_SaleNumberProperty, Common.TransactionAutoNumber.GetTransactionAutoNumber("Sale", "[crm].[Sale]", "Code"))
    End Sub

    ''' <summary>
    ''' The TransactionScope attribute makes the data portal run this method inside a transaction.
    ''' The mergeDefault calls and the child updates below are committed together or rolled back
    ''' together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()


        Using connection As ConnectionManager(Of SqlClient.SqlConnection) = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cm As SqlClient.SqlCommand = connection.Connection.CreateCommand

                ' One stored-procedure command is reused for every key. SaveDefault rebuilds its
                ' parameters on each call.
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[crm].[mergeDefault]"

                ' Each key string is what mergeDefault receives as @OptionKey. Changing a key
                ' changes which stored option is written, without any error. Only properties
                ' marked dirty actually reach the database.
                SaveDefault(cm, "CASE_FILE_CATEGORY", _CategoryProperty)
                SaveDefault(cm, "CASE_FILE_PRIORITY", _CaseFilePriorityProperty)
                SaveDefault(cm, "CASE_FILE_STATUS", _CaseFileStatusProperty)
                SaveDefault(cm, "REMARK_CATEGORY", _RemarkCategoryProperty)
                SaveDefault(cm, "REMARK_PRIORITY", _RemarkPriorityProperty)
                SaveDefault(cm, "REMARK_STATUS", _RemarkStatusProperty)
                SaveDefault(cm, "EMAIL_CATEGORY", _EmailCategoryProperty)
                SaveDefault(cm, "EMAIL_PRIORITY", _EmailPriorityProperty)
                SaveDefault(cm, "EMAIL_STATUS", _EmailStatusProperty)
                SaveDefault(cm, "PHONE_CALL_CATEGORY", _PhoneCallCategoryProperty)
                SaveDefault(cm, "PHONE_CALL_PRIORITY", _PhoneCallPriorityProperty)
                SaveDefault(cm, "PHONE_CALL_STATUS", _PhoneCallStatusProperty)
                SaveDefault(cm, "TASK_CATEGORY", _TaskCategoryProperty)
                SaveDefault(cm, "TASK_PRIORITY", _TaskPriorityProperty)
                SaveDefault(cm, "TASK_STATUS", _TaskStatusProperty)
                SaveDefault(cm, "LEAD_SALES_SOURCE", _LeadSalesSourceProperty)
                SaveDefault(cm, "LEAD_SALES_CATEGORY", _LeadSalesCategoryProperty)
                SaveDefault(cm, "LEAD_SALES_PROCESS", _LeadSalesProcessProperty)
                SaveDefault(cm, "OPPORTUNITY_SALES_SOURCE", _OpportunitySalesSourceProperty)
                SaveDefault(cm, "OPPORTUNITY_SALES_CATEGORY", _OpportunitySalesCategoryProperty)
                SaveDefault(cm, "OPPORTUNITY_SALES_PROCESS", _OpportunitySalesProcessProperty)


                ' Child objects are saved after the defaults, within the same connection block and
                ' transaction.
                FieldManager.UpdateChildren(Me)

                ' The edit is logged against Id even when no field was dirty and no mergeDefault
                ' call ran.
                ApplicationLog.WriteEntry(Id, Me.GetType(), Enumerations.ApplicationLogAction.Edit)

            End Using
        End Using

    End Sub

    Private Sub SaveDefault(cm As SqlClient.SqlCommand, OptionKey As String, optionValue As Csla.Core.IPropertyInfo, Optional ForceSave As Boolean = False)
        If (FieldManager.IsFieldDirty(optionValue) Or ForceSave) = True Then
            With cm
                ' The command is shared between calls, so the previous key's parameters must be
                ' removed. Otherwise AddWithValue would add a second @OptionKey and @OptionValue.
                cm.Parameters.Clear()
                .Parameters.AddWithValue("@OptionKey", OptionKey)
                ' Boolean values are sent as their text form, "True" or "False". Every property
                ' passed in DataPortal_Update is Integer, so those calls take the Else branch.
                If optionValue.Type Is GetType(Boolean) Then
                    .Parameters.AddWithValue("@OptionValue", ReadProperty(optionValue).ToString)
                Else
                    .Parameters.AddWithValue("@OptionValue", ReadProperty(optionValue))
                End If

                .ExecuteNonQuery()
            End With
        End If
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Defaults, Integer))
        ' Deletion is not supported and always throws.
        Throw New System.NotImplementedException()
    End Sub

    ''' <summary>
    ''' Private implementation of ILockableObject.Id, which exposes the same value as the public Id
    ''' property.
    ''' </summary>
    Private ReadOnly Property LockableId As Integer Implements Core.ILockableObject.Id
        Get
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' Constant label this object reports through ILockableObject.
    ''' </summary>
    Public ReadOnly Property Description As String Implements ILockableObject.Description
        Get
            Return "Contact Management Defaults"
        End Get
    End Property
#End Region

End Class
End Namespace
