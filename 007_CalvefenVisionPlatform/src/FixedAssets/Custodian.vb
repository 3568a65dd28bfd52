Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace FixedAssets
''' <summary>
''' Custodian General Business Object
''' </summary>
<Serializable()> _
Public NotInheritable Class Custodian
    Inherits CalvefenBusinessBase(Of Custodian)
    Implements ILockableObject

#Region "Business Properties And Methods"

#Region "Properties"

    ''' <summary>
    ''' Id is read-only to callers and changes only through LoadProperty: from GetNextId when
    ''' created, from the CustodianId column when fetched, and from the merge procedure's output
    ''' after a save. It also serves as ILockableObject.Id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer Implements ILockableObject.Id
        Get
            Return MyBase.GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Code is required and at most 25 characters. AddBusinessRules also registers a
    ''' NoDuplicatesAllowed rule on it.
    ''' </summary>
    <Required(), StringLength(25)> _
    Public Property Code() As String
        Get
            Return MyBase.GetProperty(_CodeProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Description is required, at most 50 characters, and also serves as
    ''' ILockableObject.Description.
    ''' </summary>
    <Required(), StringLength(50)> _
    Public Property Description() As String Implements ILockableObject.Description
        Get
            Return MyBase.GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            MyBase.SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Active maps to the IsActive column. New objects start True, and saving an existing object
    ''' with it False first runs the inactive check in DoInsertUpdate.
    ''' </summary>
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
        Get
            Return MyBase.GetProperty(_ActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            MyBase.SetProperty(_ActiveProperty, value)
        End Set
    End Property

#End Region

#Region " Validation Rules "

#End Region

#End Region

#Region "Factory methods"

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' The base rules are added first. Then NoDuplicatesAllowed is registered on Code and given the
    ''' table, the Code column to compare and the CustodianId column as the key.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[Custodian]", "Code", "CustodianId"))
    End Sub

    ''' <summary>
    ''' Private so that instances come only through the shared factory and the data portal methods
    ''' below.
    ''' </summary>
    Private Sub New()
        ' Use factory methods and do not use direct creation.
    End Sub

    ''' <summary>
    ''' Resolves a code to its id with a scalar query, then loads the full object by that id. A code
    ''' with no row throws DoesNotExistException instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetObject(ByVal code As String) As Custodian
        Dim result As Custodian
        ' The code is bound as the @Code parameter; only the fixed table and column names are
        ' formatted into the SQL text.
        Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CustodianId", "[fa].[Custodian]", "Code"), "@Code", code)
        If Id.HasValue Then
            result = CalvefenGeneralBusinessBase(Of Custodian).GetObject(Id.Value)
        Else
            Throw New DoesNotExistException(GetType(Custodian))
        End If
        Return result
    End Function

    ''' <summary>
    ''' A new custodian gets its next id and starts active before the base create runs; Code and
    ''' Description are left unset.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ActiveProperty, True)
        MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Loads one row by CustodianId. The first row read fills every property and the audit fields,
    ''' and an id with no row throws DoesNotExistException.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Custodian, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[fa].[Custodian]", "CustodianId")
                cmd.Parameters.AddWithValue("@Id", criteria.Value)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If Not .Read Then
                            Throw New DoesNotExistException(GetType(Custodian))
                        End If
                        LoadProperty(_IdProperty, .GetInteger("CustodianId"))
                        LoadProperty(_CodeProperty, .GetString("Code"))
                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                        ' The audit values are plain fields assigned directly, not registered
                        ' properties loaded through LoadProperty.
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
    ''' The TransactionScope attribute runs the save inside one transaction scope, so work enlisted
    ''' in it commits or rolls back together.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Insert and update both call DoInsertUpdate, which sends the same [fa].[mergeCustodian] call
    ''' whether the row is new or existing.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' The delete is logged first and [fa].[deleteCustodian] runs afterwards, both inside the same
    ''' TransactionScope. If the procedure throws, enlisted work is rolled back.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
      Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Custodian, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            'Log Delete
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)
            Using cmd = ctx.Connection.CreateCommand
                ' The delete is a stored procedure call that takes only the id.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[deleteCustodian]"

                With cmd
                    .Parameters.AddWithValue("@CustodianId", criteria.Value)
                    .ExecuteNonQuery()
                End With
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Saves a new or existing custodian through one stored procedure, then copies the
    ''' database-returned id and timestamp back into the object and writes a log entry.
    ''' </summary>
    Private Sub DoInsertUpdate()
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' Only an existing record being saved as inactive is checked. The check runs before
            ' any write, so if it throws, the procedure is never called.
            If Not IsNew AndAlso Not Active Then
                InactiveDeleteRule.CanMakeRecordInactive(GetType(Custodian), Id, True)
            End If

            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[mergeCustodian]"
                With cmd
                    ' @CustodianId is InputOutput: it sends the current id and receives the id the
                    ' procedure leaves in it, which LoadProperty then stores.
                    Dim idParam As SqlParameter = .Parameters.AddWithValue("@CustodianId", Id)
                    idParam.Direction = ParameterDirection.InputOutput

                    ' @LastModifiedOn also goes both ways: the local Now is sent, and the value
                    ' the procedure returns becomes _LastModifiedDateTime.
                    Dim modifiedParam As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
                    modifiedParam.Direction = ParameterDirection.InputOutput

                    With .Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", Active)
                        ' The current principal's user name is sent as LastModifiedBy and is later
                        ' copied into _LastModifiedBy as well.
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        ' @ApplicationKey is a fixed literal sent unchanged with every save.
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                    End With

                    .ExecuteNonQuery()

                    ' Output values are read only after ExecuteNonQuery. A DBNull left in either
                    ' parameter would make CInt or CDate throw.
                    LoadProperty(_IdProperty, CInt(idParam.Value))
                    _LastModifiedDateTime = CDate(modifiedParam.Value)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' For an insert, IsNew is still True here, so a new record takes its creation
                    ' time and user from the values just saved. An update keeps the creation
                    ' fields loaded at fetch.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End With

                'Log Save
                ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Update))
            End Using
        End Using
    End Sub
#End Region

End Class

#Region " Common "
''' <summary>
''' A read-only copy of one custodian's Code, Description and Active. Unlike Custodian, a missing
''' row does not throw; it leaves IsValid False.
''' </summary>
<Serializable()>
Public NotInheritable Class CustodianDetailInfo
    Inherits CalvefenReadOnlyBase(Of CustodianDetailInfo)

#Region " Business Methods "

#Region "Properties"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Filled only when DataPortal_Fetch finds a row; otherwise it stays 0.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return MyBase.GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return MyBase.GetProperty(_CodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return MyBase.GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return MyBase.GetProperty(_ActiveProperty)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Set True only when DataPortal_Fetch reads a row. False means the requested id matched
    ''' nothing and the other properties hold their defaults.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return Me._isValid
        End Get
    End Property
#End Region

#Region " Factory Methods "

    Private Sub New()
        ' Prevents direct creation
    End Sub

    ''' <summary>
    ''' Shadows hides the base GetObject. The id is wrapped in a SingleCriteria, which the data
    ''' portal routes to DataPortal_Fetch below.
    ''' </summary>
    Public Shared Shadows Function GetObject(ByVal Id As Integer) As CustodianDetailInfo
        Return DataPortal.Fetch(Of CustodianDetailInfo)(New SingleCriteria(Of CustodianDetailInfo, Integer)(Id))
    End Function

    ''' <summary>
    ''' A code with no match makes the scalar query return Nothing, which GetValueOrDefault turns
    ''' into 0, so the fetch proceeds with id 0. Unless a row has id 0, the result has IsValid False
    ''' rather than an exception.
    ''' </summary>
    Public Shared Shadows Function GetObject(ByVal code As String) As CustodianDetailInfo
        Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CustodianId", "[fa].[Custodian]", "Code"), "@Code", code).GetValueOrDefault(0))
    End Function

    ''' <summary>
    ''' Reads the row for the id without throwing when it is absent; IsValid records whether a row
    ''' was found.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustodianDetailInfo, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[fa].[Custodian]", "CustodianId")
                cmd.Parameters.AddWithValue("@Id", criteria.Value)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        If .Read Then
                            Me._isValid = True
                            LoadProperty(_IdProperty, .GetInteger("CustodianId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                        End If
                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region
End Class
#End Region
End Namespace
