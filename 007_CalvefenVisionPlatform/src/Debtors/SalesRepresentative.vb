' Holds one sales representative record with its code, name, contact details, commission method, a
' single physical address child and a lazily loaded commission list, built on the CSLA
' business-object pattern. New objects get their defaults in DataPortal_Create, and existing ones
' are read by id in DataPortal_Fetch, which also builds the address from the same reader row.
' Insert and update both go through DoInsertUpdate: the parent row is merged first so the stored
' id is known, then FieldManager.UpdateChildren saves the address and commissions. Validation
' requires a unique Code and at least one sales commission, and changes to commission items re-run
' that check.
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Debtors

    <Serializable()>
    Public NotInheritable Class SalesRepresentative
        Inherits CalvefenBusinessBase(Of SalesRepresentative)
        Implements ILockableObject

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Loaded only by the data portal methods; there is no setter, so the id comes from
        ''' GetNextId on create, from the row on fetch, or from the merge procedure's output after a
        ''' save.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        <Required(), StringLength(25)>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CodeProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)

        <Required(), StringLength(50)>
        Public Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_NameProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)

        Public Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IsActiveProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _CommissionMethodProperty As PropertyInfo(Of CommissionMethod) = RegisterProperty(Of CommissionMethod)(Function(c) c.CommissionMethodChoice)

        Public Property CommissionMethodChoice As CommissionMethod
            Get
                Return GetProperty(_CommissionMethodProperty)
            End Get
            Set(ByVal Value As CommissionMethod)
                SetProperty(_CommissionMethodProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _AddressProperty As PropertyInfo(Of SalesRepresentativeAddress) = RegisterProperty(Of SalesRepresentativeAddress)(Function(c) c.Address)

        Public ReadOnly Property Address As SalesRepresentativeAddress
            Get
                ' Loaded on first read when neither Create nor Fetch has put an address into the
                ' field manager.
                If Not FieldManager.FieldExists(_AddressProperty) Then
                    LoadProperty(_AddressProperty, CalvefenGeneralBusinessBase(Of SalesRepresentativeAddress).GetObject(1))
                End If
                Return GetProperty(_AddressProperty)
            End Get
        End Property

        Private Shared ReadOnly _Telephone1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone1)

        <StringLength(25)>
        Public Property Telephone1 As String
            Get
                Return GetProperty(_Telephone1Property)
            End Get
            Set(ByVal Value As String)
                SetProperty(_Telephone1Property, Value)
            End Set
        End Property

        Private Shared ReadOnly _Telephone2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone2)

        <StringLength(25)>
        Public Property Telephone2 As String
            Get
                Return GetProperty(_Telephone2Property)
            End Get
            Set(ByVal Value As String)
                SetProperty(_Telephone2Property, Value)
            End Set
        End Property

        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)

        <StringLength(25)>
        Public Property Fax As String
            Get
                Return GetProperty(_FaxProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FaxProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

        <RegularExpression(RegExPatterns.Email), StringLength(100)>
        Public Property Email As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_EmailProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _CommissionsProperty As PropertyInfo(Of SalesRepresentativeCommissionList) = RegisterProperty(Of SalesRepresentativeCommissionList)(Function(c) c.Commissions)

        Public ReadOnly Property Commissions As SalesRepresentativeCommissionList
            Get
                ' Fetch never loads this list, so the first read of an existing record queries it
                ' by the current Id; Create loads it up front instead.
                If Not FieldManager.FieldExists(_CommissionsProperty) Then
                    LoadProperty(_CommissionsProperty, SalesRepresentativeCommissionList.GetList(Me.Id))
                End If
                Return GetProperty(_CommissionsProperty)
            End Get
        End Property

#End Region

#Region " Business Logic "

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' Only changes to commission items mark Commissions as changed, so the parent shows as
            ' dirty when a commission is edited; changes from other children skip this step.
            If TypeOf e.ChildObject Is SalesRepresentativeCommission Then
                PropertyHasChanged(_CommissionsProperty.Name)
            End If
            MyBase.OnChildChanged(e)
            ' since we can't run rules on a changed child collection,
            ' we need to run them manually
            ValidationRules.CheckRules(_CommissionsProperty)
        End Sub

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Code must not already exist in [dr].[SalesRepresentative]; SalesRepresentativeId is
            ' passed as the key column. Priority 5 places this rule, and the commission rule
            ' below, after the default-priority rules, so CSLA can skip them once an earlier rule
            ' has failed.
            ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(
                AddressOf CommonRules.NoDuplicatesAllowed,
                New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[dr].[SalesRepresentative]", "Code", "SalesRepresentativeId", Nothing), 5)

            ValidationRules.AddRule(Of SalesRepresentative)(AddressOf HasSalesCommission, _CommissionsProperty, 5)
        End Sub

        ''' <summary>
        ''' Shared rule that reads the commission list through the target, so calling it also
        ''' triggers the lazy load of Commissions. A sales commission count of 0 breaks the rule and
        ''' sets the message shown to the user.
        ''' </summary>
        Private Shared Function HasSalesCommission(target As Object, e As Csla.Validation.RuleArgs) As Boolean
            With CType(target, SalesRepresentative)
                If .Commissions.GetSalesCommissionCount() > 0 Then
                    Return True
                Else
                    e.Description = "Each Sales Representative must have at least one Sales Commission target."
                    Return False
                End If
            End With
        End Function


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' prevents public scope
        End Sub

        ''' <summary>
        ''' Looks up the id for a code with a parameterised scalar query, then loads the full object
        ''' by that id. For example, a code with no matching row gives a null result and raises
        ''' DoesNotExistException instead of returning Nothing.
        ''' </summary>
        Public Shared Function GetObject(codeValue As String) As SalesRepresentative
            Dim parentId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @Code", "SalesRepresentativeId", "[dr].[SalesRepresentative]", "Code"), "@Code", codeValue)
            If parentId.HasValue Then
                Return CalvefenGeneralBusinessBase(Of SalesRepresentative).GetObject(parentId.Value)
            Else
                Throw New DoesNotExistException(GetType(SalesRepresentative))
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The order matters here: Id is loaded before the address, because the address factory
        ''' creates a new child when the id is 0 or less and otherwise fetches by that id. The
        ''' commission list is loaded with 0 rather than the new Id. New records start active, with
        ''' OnProfit as their commission method.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_AddressProperty, SalesRepresentativeAddress.GetObject(Me.Id, AddressType.Physical))
            LoadProperty(_CommissionMethodProperty, CommissionMethod.OnProfit)
            LoadProperty(_CommissionsProperty, SalesRepresentativeCommissionList.GetList(0))
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads one row by id; no row raises DoesNotExistException. The same row must also carry
        ''' the address columns (Street, Suburb, State, Country, PostCode), because the address
        ''' child reads them from this reader.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SalesRepresentative, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SalesRepresentativeId",
                        "[dr].[SalesRepresentative]", "SalesRepresentativeId")

                    cmd.Parameters.AddWithValue("@SalesRepresentativeId", criteria.Value)
                    Using srdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If srdr.Read Then
                            With srdr
                                LoadProperty(_IdProperty, .GetInteger("SalesRepresentativeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_NameProperty, .GetString("Name"))
                                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                                ' The stored integer is converted to the CommissionMethod enum as
                                ' it is loaded.
                                LoadPropertyConvert(Of CommissionMethod, Integer)(_CommissionMethodProperty, .GetInteger("CommissionMethodId"))
                                LoadProperty(_Telephone1Property, .GetString("Telephone1"))
                                LoadProperty(_Telephone2Property, .GetString("Telephone2"))
                                LoadProperty(_FaxProperty, .GetString("Fax"))
                                LoadProperty(_EmailProperty, .GetString("Email"))

                                ' Audit fields go straight into the backing fields, so they aren't
                                ' tracked as property changes.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                LoadProperty(_AddressProperty, SalesRepresentativeAddress.GetObject(AddressType.Physical, srdr))
                            End With
                        Else
                            Throw New DoesNotExistException(GetType(SalesRepresentative))
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share one merge routine, each inside a transaction scope that also
        ''' covers the child saves done in DoInsertUpdate.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of SalesRepresentative, Integer))
            Using ConnMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd = ConnMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesRepresentative]"
                    cmd.Parameters.AddWithValue("@SalesRepresentativeId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Merges the parent row, copies the returned id and timestamp back, then saves children.
        ''' The children must be saved after the id is reloaded, because the address writes
        ''' salesRep.Id as its key. IsNew stays true for an insert throughout this method, which is
        ''' how the created fields and the log action are chosen.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The inactive check only runs for existing records being saved as inactive; a new
                ' record saved with IsActive False skips it.
                If Not Me.IsNew Then
                    If Not Me.IsActive Then
                        InactiveDeleteRule.CanMakeRecordInactive(GetType(SalesRepresentative), Me.Id, True)
                    End If
                End If
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSalesRepresentative]"
                    ' InputOutput, so the procedure's id replaces the locally generated one and is
                    ' loaded back below.
                    Dim salesRepIdParam = cmd.Parameters.AddWithValue("@SalesRepresentativeId", Me.Id)
                    salesRepIdParam.Direction = ParameterDirection.InputOutput
                    ' Sent as the current time, but the value read back after execution is the one
                    ' stored in the audit field.
                    Dim lastModifiedOnParam = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedOnParam.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue("@Code", Me.Code)
                        .AddWithValue("@Name", Me.Name)
                        .AddWithValue("@IsActive", Me.IsActive)
                        .AddWithValue("@CommissionMethod", Me.CommissionMethodChoice)
                        .AddWithValue("@Telephone1", Me.Telephone1)
                        .AddWithValue("@Telephone2", Me.Telephone2)
                        .AddWithValue("@Fax", Me.Fax)
                        .AddWithValue("@Email", Me.Email)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, CType(salesRepIdParam.Value, Integer))
                    _LastModifiedDateTime = CType(lastModifiedOnParam.Value, DateTime)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName

                    ' On insert, the creation audit fields match the first modification values.
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End Using
            End Using
            FieldManager.UpdateChildren(Me)
            ' Add or Update is chosen from IsNew, which is still true here when inserting.
            ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(Me.IsNew, ApplicationLogAction.Add, ApplicationLogAction.Update))
        End Sub

#End Region

        ''' <summary>
        ''' The lock description shown for this record is its Name.
        ''' </summary>
        Public ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                Return Name
            End Get
        End Property

        ''' <summary>
        ''' Explicit private implementation, so the interface's Id maps to the overridden Id
        ''' property without a second public member.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property
    End Class

End Namespace
