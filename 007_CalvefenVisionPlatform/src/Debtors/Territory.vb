Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Common

Namespace Debtors

    ''' <summary>
    '''   The Territory object represents simple lookup classification records required to be stored in the 
    '''   platform relational DB 
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class Territory
        Inherits CalvefenBusinessBase(Of Territory)
        Implements ILockableObject


#Region " Property Getters & Setters"

#Region " 'Static' Field declarations "

#Region " Id "
        ''' <summary>
        ''' Gets the Id for the Object 
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Callers can only read Id. It is set by DataPortal_Create, by a fetch, and by the value
        ''' that the merge procedure hands back on save.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ILockableObject.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
#End Region ' id 

#Region " Code "
        ''' <summary>
        ''' Code must be present and at most 25 characters. AddBusinessRules also checks it for
        ''' duplicates against the Code column of the Territory table.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required(), StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property
#End Region ' Code 

#Region " Description "
        ''' <summary>
        ''' Reference => the description property is linked to a DB column carrying the same property name
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Description must be present and at most 50 characters. It is also returned as the
        ''' ILockableObject description at the end of the class.
        ''' </summary>
        <Required(), StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
#End Region ' Description 

#Region " Active "

        ''' <summary>
        ''' New objects start with Active set to true. Saving an existing object with Active set to
        ''' false first runs the inactivity check in DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

#End Region ' Active 

#End Region ' 'Static' Field declarations 

#End Region ' Property Getters & Setters 

#Region " Validation "

        ''' <summary>
        ''' Add the Validation Rules 
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()
            ' The base rules are kept. The added rule receives the table, the Code column and the
            ' TerritoryId key column, so the shared duplicate check can compare Code against other
            ' rows of [dr].[Territory].
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[dr].[Territory]", "Code", "TerritoryId"))
        End Sub

#End Region ' Validation 

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances are created only through the data portal.
        ''' </summary>
        Private Sub New()
            'enforces the use of the factory methods
        End Sub

        ''' <summary>
        ''' The id from GetNextId and Active = True are loaded before the base create runs, so they
        ''' are already in place when it executes.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            '(for new objects) - set Property Defaults, this can get the next available ID
            LoadProperty(_IdProperty, GetNextId())

            'Flag new records as active by default
            LoadProperty(_ActiveProperty, True)

            MyBase.DataPortal_Create()
        End Sub

#End Region ' Factory Methods 

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' Retrieve an object by Id from the SQL Store and populate the Business Object 
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Territory, Integer))
            ' Fills this object from the single row with the given TerritoryId. A missing row
            ' throws DoesNotExistException instead of leaving an empty object.
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    ' SELECT * is needed here because the audit columns are read along with the
                    ' data columns.
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TerritoryId", "[dr].[Territory]", "TerritoryId")
                    command.Parameters.AddWithValue("@TerritoryId", criteria.Value)


                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader())
                        If (dr.Read()) Then
                            'populate the  object
                            With dr
                                ' LoadProperty sets values without running rules or marking the
                                ' object dirty, so a freshly fetched object starts clean.
                                LoadProperty(_IdProperty, .GetInteger("TerritoryId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                'the SELECT statement also returns the audit columns
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            'the record wasn't found - throw a 'does not exist' Exception
                            Throw New DoesNotExistException(GetType(Territory))
                        End If
                    End Using
                End Using
            End Using
        End Sub
#End Region ' Fetch 

#Region " Insert "

        ''' <summary>
        '''   Insert the record in the data Store 
        ''' </summary>
        ''' <remarks></remarks>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share DoInsertUpdate, and the TransactionScope attribute wraps the
            ' whole merge call in one transaction.
            DoInsertUpdate()
        End Sub

#End Region ' Insert 

#Region " Update "

        ''' <summary>
        ''' Update the record in the data Store 
        ''' </summary>
        ''' <remarks></remarks>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region ' Update 

#Region " Delete "

        ''' <summary>
        ''' Deletes by id inside a transaction scope. The log entry is written first, while the row
        ''' still exists, and then [dr].[deleteTerritory] runs.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Territory, Integer))
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Audit the object, just before it is deleted
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[deleteTerritory]"

                    command.Parameters.AddWithValue("@TerritoryId", criteria.Value)

                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region ' Delete 

#Region " DoInsertUpdate "

        ''' <summary>
        ''' Shared by insert and update. It sends every field to [dr].[mergeTerritory], then copies
        ''' back the id and modification time the procedure returns, and finally writes the audit
        ''' fields and a log entry.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The inactivity check runs only for an existing record being saved as inactive. A
                ' new record saved as inactive skips it, and an active record is never checked.
                If Not IsNew AndAlso Active = False Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(Territory), Id, True)
                End If

                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[mergeTerritory]"

                    ' InputOutput, so the id the procedure hands back replaces the one taken from
                    ' GetNextId at creation.
                    Dim idParameter As SqlParameter = command.Parameters.AddWithValue("@TerritoryId", Me.Id)
                    idParameter.Direction = ParameterDirection.InputOutput

                    ' Now is only the starting value. The procedure's output replaces it and is
                    ' copied into the modification audit field after the call.
                    Dim lastModifiedOn As SqlParameter = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedOn.Direction = ParameterDirection.InputOutput

                    With command.Parameters
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@IsActive", Active)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    command.ExecuteNonQuery()

                    ' CInt and CDate throw if the procedure leaves either output as DBNull, so a
                    ' save without returned values fails here.
                    LoadProperty(_IdProperty, CInt(idParameter.Value))
                    _LastModifiedDateTime = CDate(lastModifiedOn.Value)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' Within DataPortal_Insert the data portal has not yet marked the object old,
                    ' so IsNew is still true. On insert, the creation audit fields take the
                    ' modification values; on update they keep what was fetched.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The same IsNew test picks the log action, so an insert logs Insert and an
                    ' update logs Update.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

                End Using
            End Using

        End Sub

#End Region

#End Region ' Data Access 

#Region " ILockableObject Implementation "

        ''' <summary>
        ''' Kept private, so the description is reached only through ILockableObject, where it
        ''' returns the Description property.
        ''' </summary>
        Private ReadOnly Property ILockableObjectDescription As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

#End Region

    End Class
End Namespace
