' Holds one reminder record tied to a parent object of one of several kinds, and implements it as
' a CSLA business object. Each ReminderType is mapped to a concrete reminder class, and that
' class's full name is used for every permission check. A root instance is loaded by id with a
' text query. A child instance reads the current row of a reader that the caller supplies, through
' GetObject and then Child_Fetch. Insert, update and child update all go through DoInsertUpdate,
' which calls one stored procedure and copies the returned id and timestamp back. Deletion goes
' through DeleteObject, which checks permission and then hands off to the concrete class.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports System.Threading
Imports System.Data.SqlClient

Namespace Common

#Region " Entity "

''' <summary>
''' Marked serializable so the CSLA data portal can copy the object between client and server.
''' </summary>
<Serializable()>
Public Class Reminder
    Inherits CalvefenBusinessBase(Of Reminder)
    Implements ILockableObject


#Region " Business Methods & Properities "

    ''' <summary>
    ''' Id has no public setter; it is set only by the fetch methods or from the output parameter
    ''' returned by the save procedure, and it stays 0 on a newly created object.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _TypeProperty As PropertyInfo(Of ReminderType) = RegisterProperty(Of ReminderType)(Function(c) c.Type)
    Public Overridable ReadOnly Property Type() As ReminderType
        Get
            Return GetProperty(_TypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' ParentId identifies the owning record and maps to the ObjectId column; it comes from the
    ''' create criteria or from a fetch.
    ''' </summary>
    Private Shared ReadOnly _ParentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentId)
    Public ReadOnly Property ParentId As Integer
        Get
            Return GetProperty(_ParentIdProperty)
        End Get
    End Property

    ''' <summary>
    ''' ParentCode and ParentDescription are display values filled only by Child_Fetch from
    ''' ObjectCode and ObjectDescription; DoInsertUpdate never sends them.
    ''' </summary>
    Private Shared ReadOnly _ParentCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentCode)
    Public ReadOnly Property ParentCode As String
        Get
            Return GetProperty(_ParentCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _ParentDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentDescription)
    Public ReadOnly Property ParentDescription As String
        Get
            Return GetProperty(_ParentDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)
    Public Property Completed() As Boolean
        Get
            Return GetProperty(_CompletedProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_CompletedProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DueDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.DueDate)
    Public Property DueDate() As DateTime
        Get
            Return GetProperty(_DueDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_DueDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AssignedUserProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AssignedUser)
    Public Property AssignedUser() As Integer
        Get
            Return GetProperty(_AssignedUserProperty)
        End Get
        Set(value As Integer)
            SetProperty(_AssignedUserProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AssignedUserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssignedUserName)
    Public Property AssignedUserName() As String
        Get
            Return GetProperty(_AssignedUserNameProperty)
        End Get
        Set(value As String)
            SetProperty(_AssignedUserNameProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required(),
     StringLength(255)>
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Maps each reminder kind to its concrete class and asks the current principal about that
    ''' class's full name, so GeneralLedger is checked against AccountReminder. Any ReminderType
    ''' value not listed falls through and returns False.
    ''' </summary>
    Public Shared Function CanAdd(type As ReminderType) As Boolean
        Select Case type
            Case ReminderType.Customer : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(CustomerReminder).FullName)
            Case ReminderType.GeneralLedger : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(AccountReminder).FullName)
            Case ReminderType.Product : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(ProductReminder).FullName)
            Case ReminderType.Supplier : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(SupplierReminder).FullName)
            Case ReminderType.Job : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(JobReminder).FullName)
            Case ReminderType.StructuredProduct : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(StructuredProductReminder).FullName)
            Case ReminderType.Project : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(ProjectReminder).FullName)
            Case ReminderType.FixedAsset : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(FixedAssetReminder).FullName)
            Case ReminderType.Insurance : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(InsuranceReminder).FullName)
            Case ReminderType.ServiceItem : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(ServiceItemReminder).FullName)
            Case ReminderType.Campaign : Return Security.Principal.CurrentPrincipal.CanAddObject(GetType(CampaignReminder).FullName)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Uses the same mapping as CanAdd. CanWriteProperty calls it to decide whether Completed may
    ''' be changed on an instance of this Type.
    ''' </summary>
    Public Shared Function CanEdit(type As ReminderType) As Boolean
        Select Case type
            Case ReminderType.Customer : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(CustomerReminder).FullName)
            Case ReminderType.GeneralLedger : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(AccountReminder).FullName)
            Case ReminderType.Product : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(ProductReminder).FullName)
            Case ReminderType.Supplier : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(SupplierReminder).FullName)
            Case ReminderType.Job : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(JobReminder).FullName)
            Case ReminderType.StructuredProduct : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(StructuredProductReminder).FullName)
            Case ReminderType.Project : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(ProjectReminder).FullName)
            Case ReminderType.FixedAsset : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(FixedAssetReminder).FullName)
            Case ReminderType.Insurance : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(InsuranceReminder).FullName)
            Case ReminderType.ServiceItem : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(ServiceItemReminder).FullName)
            Case ReminderType.Campaign : Return Security.Principal.CurrentPrincipal.CanEditObject(GetType(CampaignReminder).FullName)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Uses the same mapping as CanAdd. DeleteObject calls it before choosing which concrete class
    ''' to delete.
    ''' </summary>
    Public Shared Function CanDelete(type As ReminderType) As Boolean
        Select Case type
            Case ReminderType.Customer : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(CustomerReminder).FullName)
            Case ReminderType.GeneralLedger : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(AccountReminder).FullName)
            Case ReminderType.Product : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(ProductReminder).FullName)
            Case ReminderType.Supplier : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(SupplierReminder).FullName)
            Case ReminderType.Job : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(JobReminder).FullName)
            Case ReminderType.StructuredProduct : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(StructuredProductReminder).FullName)
            Case ReminderType.Project : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(ProjectReminder).FullName)
            Case ReminderType.FixedAsset : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(FixedAssetReminder).FullName)
            Case ReminderType.Insurance : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(InsuranceReminder).FullName)
            Case ReminderType.ServiceItem : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(ServiceItemReminder).FullName)
            Case ReminderType.Campaign : Return Security.Principal.CurrentPrincipal.CanDeleteObject(GetType(CampaignReminder).FullName)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Uses the same mapping as CanAdd, with the principal's access permission.
    ''' </summary>
    Public Shared Function CanAccess(type As ReminderType) As Boolean
        Select Case type
            Case ReminderType.Customer : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(CustomerReminder).FullName)
            Case ReminderType.GeneralLedger : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(AccountReminder).FullName)
            Case ReminderType.Product : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductReminder).FullName)
            Case ReminderType.Supplier : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(SupplierReminder).FullName)
            Case ReminderType.Job : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(JobReminder).FullName)
            Case ReminderType.StructuredProduct : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(StructuredProductReminder).FullName)
            Case ReminderType.Project : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProjectReminder).FullName)
            Case ReminderType.FixedAsset : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(FixedAssetReminder).FullName)
            Case ReminderType.Insurance : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(InsuranceReminder).FullName)
            Case ReminderType.ServiceItem : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ServiceItemReminder).FullName)
            Case ReminderType.Campaign : Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(CampaignReminder).FullName)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as the principal can access any reminder kind. If there are no such
    ''' permissions, every enum value is checked and the result is False.
    ''' </summary>
    Public Shared Function CanAccess() As Boolean
        For Each type As ReminderType In [Enum].GetValues(GetType(ReminderType))
            If CanAccess(type) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Child instances are read-only except for Completed. Completed is writable only with edit
    ''' permission on this reminder's Type, whether the instance is a root or a child. Any other
    ''' property on a root defers to the base rules. Example: for a child, "DueDate" gives False,
    ''' and "Completed" on a Customer reminder gives whatever CanEdit(Customer) returns.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If IsChild AndAlso Not propertyName.Equals(_CompletedProperty.Name) Then
            Return False
        End If

        If propertyName.Equals(_CompletedProperty.Name) Then
            Return CanEdit(Me.Type)
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' A protected constructor means instances come only from the data portal, through create,
    ''' fetch or FetchChild.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Permission is checked before the dispatch, so a ReminderType that is not listed fails
    ''' CanDelete and raises SecurityException before the Case Else is reached. Each branch passes
    ''' criteria typed on Reminder, which matches the DataPortal_Delete overload below; the concrete
    ''' class named in the branch decides which object the portal builds.
    ''' </summary>
    Public Shared Sub DeleteObject(ByVal Id As Integer, ByVal Type As ReminderType)
        If Not CanDelete(Type) Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Delete", GetType(Reminder).Name))
        Select Case Type
            Case ReminderType.GeneralLedger : DataPortal.Delete(Of AccountReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Customer : DataPortal.Delete(Of CustomerReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Supplier : DataPortal.Delete(Of SupplierReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Product : DataPortal.Delete(Of ProductReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Job : DataPortal.Delete(Of JobReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.StructuredProduct : DataPortal.Delete(Of StructuredProductReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Project : DataPortal.Delete(Of ProjectReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.FixedAsset : DataPortal.Delete(Of FixedAssetReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Insurance : DataPortal.Delete(Of InsuranceReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.ServiceItem : DataPortal.Delete(Of ServiceItemReminder)(New SingleCriteria(Of Reminder, Integer)(Id))
            Case ReminderType.Campaign : DataPortal.Delete(Of CampaignReminder)(New SingleCriteria(Of Reminder, Integer)(Id))

            Case Else : Throw New InvalidProgramException("Unknown reminder type, not yet implemented")
        End Select
    End Sub

    ''' <summary>
    ''' The caller owns the reader and must have it positioned on a row. FetchChild marks the result
    ''' as a child, which is why CanWriteProperty then allows only Completed to change.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As Reminder
        Return DataPortal.FetchChild(Of Reminder)(edr)
    End Function

#End Region

#Region " Data Access "

#Region " Create "

    ''' <summary>
    ''' Defaults a new reminder to the system date held by the user default manager, not completed,
    ''' and attached to the parent id in the criteria. The base create runs last, after these values
    ''' are in place. Id stays 0 until the first save returns a stored id.
    ''' </summary>
    Protected Overloads Sub DataPortal_Create(criteria As SingleCriteria(Of Reminder, Integer))
        LoadProperty(_DueDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        LoadProperty(_CompletedProperty, False)
        LoadProperty(_ParentIdProperty, criteria.Value)
        MyBase.DataPortal_Create()
    End Sub

#End Region

#Region " Fetch "

    ''' <summary>
    ''' Loads a root reminder by id. The table and column names are fixed text in the format call,
    ''' and the id travels only as a parameter. If no row matches, DoesNotExistException is thrown.
    ''' ParentCode, ParentDescription and AssignedUserName are not read on this path and keep their
    ''' defaults.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of Reminder, Integer))
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ReminderId", "[cm].[Reminder]", "ReminderId")
                cmd.Parameters.AddWithValue("@ReminderId", criteria.Value)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Only the first row is read; ReminderId is expected to match at most one row.
                    If dr.Read Then
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("ReminderId"))
                            LoadProperty(_AssignedUserProperty, .GetInteger("UserId"))
                            LoadProperty(_DueDateProperty, .GetDateTime("DueDate"))
                            LoadProperty(_CompletedProperty, .GetBoolean("IsComplete"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ParentIdProperty, .GetInteger("ObjectId"))
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                        End With
                    Else
                        Throw New DoesNotExistException(Me.GetType)
                    End If
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region " Child_Fetch "

    ''' <summary>
    ''' Reads the reader's current row without advancing it; the caller moves between rows. The
    ''' caller's query must supply the joined columns ObjectCode, ObjectDescription and UserName as
    ''' well as the reminder columns. ReminderTypeId is converted to the enum.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("ReminderId"))
            LoadProperty(_TypeProperty, .GetEnum(Of ReminderType)("ReminderTypeId"))
            LoadProperty(_ParentIdProperty, .GetInteger("ObjectId"))
            LoadProperty(_ParentCodeProperty, .GetString("ObjectCode"))
            LoadProperty(_ParentDescriptionProperty, .GetString("ObjectDescription"))
            LoadProperty(_AssignedUserProperty, .GetInteger("UserId"))
            LoadProperty(_AssignedUserNameProperty, .GetString("UserName"))
            LoadProperty(_DueDateProperty, .GetDateTime("DueDate"))
            LoadProperty(_CompletedProperty, .GetBoolean("IsComplete"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            _LastModifiedBy = .GetString("LastModifiedBy")
            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
            _CreatedBy = .GetString("CreatedBy")
            _CreationDateTime = .GetDateTime("CreatedOn")
        End With
    End Sub

#End Region

#Region " Update "

    ''' <summary>
    ''' Has no Transactional attribute, so it runs inside whatever save the parent collection or
    ''' object is already performing.
    ''' </summary>
    Private Sub Child_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' The TransactionScope makes the save procedure and the log entry written in DoInsertUpdate
    ''' part of one ambient transaction.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

#End Region

#Region " Delete "

    <Transactional(TransactionalTypes.TransactionScope)>
    Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of Reminder, Integer))
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cm].[deleteReminder]"
                cmd.Parameters.AddWithValue("@ReminderId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " Do Actual Work "

    Private Sub DoInsertUpdate()
        Using BypassPropertyChecks
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[mergeReminder]"
                    Dim pId As New SqlParameter("@ReminderId", Id) With {.Direction = ParameterDirection.InputOutput}
                    Dim pDateTimeStamp As New SqlParameter("@LastModifiedOn", _LastModifiedDateTime) With {.Direction = ParameterDirection.Output}
                    cmd.Parameters.Add(pId)
                    cmd.Parameters.Add(pDateTimeStamp)
                    cmd.Parameters.AddWithValue("@ReminderTypeId", Convert.ToInt32(Type))
                    cmd.Parameters.AddWithValue("@ObjectId", ParentId)
                    cmd.Parameters.AddWithValue("@IsComplete", Completed)
                    cmd.Parameters.AddWithValue("@DueDate", DueDate)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@UserId", AssignedUser)
                    ' The modifying user is taken from the current principal and is not a property
                    ' the caller can set.
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cmd.ExecuteNonQuery()
                    ' Both output parameters must come back set, because DirectCast to Integer or
                    ' Date throws if the procedure leaves them as DBNull.
                    LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                    _LastModifiedDateTime = DirectCast(pDateTimeStamp.Value, Date)
                    _LastModifiedBy = Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.UserName

                    ' IsNew is still true at this point, because the data portal marks the object
                    ' old only after the save method returns. That makes it the only place the
                    ' creation audit fields get filled.
                    If IsNew Then
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' Logs Insert or Update according to IsNew, which at this point still
                    ' describes the state before the save.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                    Thread.Sleep(10)
                End Using
            End Using
        End Using
    End Sub

#End Region

#End Region

#Region " ILockableObject "

    ''' <summary>
    ''' Produces text such as "Customer Reminder" from the enum name. If an overriding Type getter
    ''' throws NotImplementedException, "Unknown Reminder" is returned instead.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
        Get
            Try
                Return String.Format("{0} Reminder", [Enum].GetName(GetType(ReminderType), Type))
            Catch ex As NotImplementedException
                Return "Unknown Reminder"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Exposes the same Id used for saving, so the lock key changes from 0 to the stored id after
    ''' the first insert.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
        Get
            Return Id
        End Get
    End Property

#End Region

End Class

#End Region

End Namespace
