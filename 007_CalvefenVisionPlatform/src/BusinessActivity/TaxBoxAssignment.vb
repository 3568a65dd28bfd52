' Defines an editable tax-box assignment and a read-only summary of it. An assignment links a tax
' box to either a general-ledger account or a tax code. The integer Account property holds either
' kind of id, and AccountType says which one it is. Validation rules look up account, tax-code and
' tax-box details, and query the table so that the same account, or the same tax code and type, is
' not used twice. The data portal builds objects through NewObject and DataPortal_Create, or by
' fetching one row. Saving goes through the merge stored procedure, and the read-only
' TaxBoxAssignmentInfo reads the same row shape through Child_Fetch.
Imports System.Security
Imports Csla
Imports Csla.Data
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.ExceptionHandling
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Primitive

Namespace BusinessActivity

''' <summary>
''' Implements ILockableObject so that the lock description can be built from the details cached by
''' the validation rules.
''' </summary>
<Serializable()> Public NotInheritable Class TaxBoxAssignment
    Inherits CalvefenBusinessBase(Of TaxBoxAssignment)
    Implements ILockableObject

#Region "Business Methods"

#Region "Properties"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Set only by DataPortal_Create or DataPortal_Fetch, and read-only after that. It decides
    ''' which validation branch runs, whether TaxBoxAssignmentType can be written, and which
    ''' stored-procedure parameter receives Account.
    ''' </summary>
    Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Enumerations.TaxBoxAssignmentAccountType) = RegisterProperty(Of Enumerations.TaxBoxAssignmentAccountType)(Function(c) c.AccountType)
    <Required()> _
    Public ReadOnly Property AccountType() As Enumerations.TaxBoxAssignmentAccountType
        Get
            Return GetProperty(_AccountTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Holds a general-ledger account id when AccountType is Account, and a tax code id when
    ''' AccountType is TaxCode. Every rule and every SQL parameter reads it in the light of
    ''' AccountType.
    ''' </summary>
    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
    Public Property Account() As Integer
        Get
            Return GetProperty(_AccountProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AccountProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaxBoxProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxBox)
    Public Property TaxBox() As Integer
        Get
            Return GetProperty(_TaxBoxProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxBoxProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' For Account-type assignments this stays at the value 0 given in DataPortal_Create, because
    ''' CanWriteProperty blocks writes to it.
    ''' </summary>
    Private Shared ReadOnly _TaxBoxAssignmentTypeProperty As PropertyInfo(Of Enumerations.TaxBoxAssignmentType) = RegisterProperty(Of Enumerations.TaxBoxAssignmentType)(Function(c) c.TaxBoxAssignmentType)
    <Required()> _
    Public Property TaxBoxAssignmentType() As Enumerations.TaxBoxAssignmentType
        Get
            Return GetProperty(_TaxBoxAssignmentTypeProperty)
        End Get
        Set(ByVal value As Enumerations.TaxBoxAssignmentType)
            SetProperty(_TaxBoxAssignmentTypeProperty, value)
        End Set
    End Property

    ' Used in Object Lock
    Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.AccountDetails)
    ''' <summary>
    ''' Filled only by AccountValidated, so it is Nothing until that rule has run for an
    ''' Account-type object.
    ''' </summary>
    Private ReadOnly Property AccountDetails() As GeneralLedger.AccountDetailInfo
        Get
            Return GetProperty(_AccountDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _TaxBoxDetailsProperty As PropertyInfo(Of TaxBoxDetailInfo) = RegisterProperty(Of TaxBoxDetailInfo)(Function(c) c.TaxBoxDetails)
    ''' <summary>
    ''' Filled only by TaxBoxValidated. Description reads it, so Description depends on the rules
    ''' having run, as they do at the end of DataPortal_Fetch.
    ''' </summary>
    Private ReadOnly Property TaxBoxDetails() As TaxBoxDetailInfo
        Get
            Return GetProperty(_TaxBoxDetailsProperty)
        End Get
    End Property

    ''' <summary>
    ''' Scans the full tax code list for the entry whose Id equals Account, and returns Nothing when
    ''' there is no match. Each call runs the lookup again.
    ''' </summary>
    Private Function GetTaxCode() As TaxCodeInfo
        Return TaxCodeInfoList.GetList().Where(Function(obj) obj.Id = Account).FirstOrDefault()
    End Function

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ' Account-type assignments cannot change their assignment type, so it keeps the 0 set at
        ' creation. Tax-code assignments fall through to the normal authorization check.
        If (propertyName = _TaxBoxAssignmentTypeProperty.Name) AndAlso (AccountType = Enumerations.TaxBoxAssignmentAccountType.Account) Then
            Return False
        End If

        Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' Rules at priority 1 run after the priority-0 rules on the same property. By default CSLA
    ''' stops before them once an earlier rule fails, so the database count queries run only after
    ''' the lookups have passed.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(AddressOf AccountValidated, _AccountProperty)
        ValidationRules.AddRule(AddressOf TaxBoxValidated, _TaxBoxProperty)
        ValidationRules.AddRule(AddressOf TaxBoxAssignmentTypeIsValid, _TaxBoxAssignmentTypeProperty)
        ValidationRules.AddRule(AddressOf TaxBoxAssignmentIsValid, _TaxBoxProperty, 1)
        ValidationRules.AddRule(AddressOf GLAccountNotInUse, _AccountProperty, 1)
        ' A change to Account or to TaxBoxAssignmentType re-runs the TaxBox rules. Those rules
        ' read AccountType, Account and the assignment type in their checks and in the duplicate
        ' query.
        ValidationRules.AddDependentProperty(_AccountProperty, _TaxBoxProperty)
        ValidationRules.AddDependentProperty(_TaxBoxAssignmentTypeProperty, _TaxBoxProperty)
    End Sub


    ''' <summary>
    ''' Loads and caches the account details, or looks up the tax code, depending on AccountType. It
    ''' fails when the item is invalid or inactive.
    ''' </summary>
    Private Shared Function AccountValidated(ByVal target As TaxBoxAssignment, ByVal e As RuleArgs) As Boolean

        ' Confirm active GL Account
        If (target.AccountType = Enumerations.TaxBoxAssignmentAccountType.Account) Then
            ' Caching the details here also feeds the lock Description, which reads
            ' AccountDetails.Code.
            target.LoadProperty(_AccountDetailsProperty, GeneralLedger.AccountDetailInfo.GetObject(target.Account))

            If (Not target.AccountDetails.IsValid) Then
                e.Description = "Account is not valid"
                Return False
            End If

            If (Not target.AccountDetails.IsActive) Then
                e.Description = "Account is not active"
                Return False
            End If

        ElseIf target.AccountType = Enumerations.TaxBoxAssignmentAccountType.TaxCode Then

            ' When the id matches no tax code the rule returns here, so the Active check below
            ' never dereferences Nothing.
            If target.GetTaxCode() Is Nothing Then
                e.Description = "Tax Code is not valid"
                Return False
            End If

            If (Not target.GetTaxCode.Active) Then
                e.Description = "Tax Code is not active"
                Return False
            End If

        End If

        Return True

    End Function


    ''' <summary>
    ''' Validates the tax box and caches its details for Description. A box can be active for
    ''' accounts and for tax codes separately, and only the flag that matches AccountType is
    ''' checked.
    ''' </summary>
    Private Shared Function TaxBoxValidated(ByVal target As TaxBoxAssignment, ByVal e As RuleArgs) As Boolean

        Dim detailInfo As TaxBoxDetailInfo = TaxBoxDetailInfo.GetObject(target.TaxBox)

        target.LoadProperty(_TaxBoxDetailsProperty, detailInfo)

        If (Not target.TaxBoxDetails.IsValid) Then
            e.Description = "Tax Box is not valid"
            Return False
        End If


        ' Example: a box with AccountActive False and TaxCodeActive True passes for a TaxCode
        ' assignment but fails here for an Account assignment.
        If (Not target.TaxBoxDetails.AccountActive) AndAlso _
           target.AccountType = Enumerations.TaxBoxAssignmentAccountType.Account Then
            e.Description = "Tax Box is not active for accounts"
            Return False
        End If

        If (Not target.TaxBoxDetails.TaxCodeActive) AndAlso _
           target.AccountType = Enumerations.TaxBoxAssignmentAccountType.TaxCode Then
            e.Description = "Tax Box is not active for tax codes"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The first check rejects the enum's zero value for tax-code assignments. The country checks
    ''' then split the four sales/purchases types by database country.
    ''' </summary>
    Private Shared Function TaxBoxAssignmentTypeIsValid(ByVal target As TaxBoxAssignment, ByVal e As RuleArgs) As Boolean

        ' In VB, comparing an enum with Nothing compares it with 0. Account-type objects are
        ' created with 0, so this check applies only to tax codes, which DataPortal_Create starts
        ' at 1.
        If (target.AccountType = Enumerations.TaxBoxAssignmentAccountType.TaxCode) AndAlso _
           (target.TaxBoxAssignmentType = Nothing) Then
            e.Description = "Invalid Tax Box assignment"
            Return False
        End If


        ' Confirm TaxBoxAssignment against relevant countries
        If (target.TaxBoxAssignmentType = Enumerations.TaxBoxAssignmentType.SalesExcludingTax OrElse _
            target.TaxBoxAssignmentType = Enumerations.TaxBoxAssignmentType.PurchasesExcludingTax) AndAlso _
           (UserDefaultManager.GetManager.CM.DatabaseCountry <> CountryInfo.GBR.Code AndAlso UserDefaultManager.GetManager.CM.DatabaseCountry <> CountryInfo.MLS.Code AndAlso UserDefaultManager.GetManager.CM.DatabaseCountry <> CountryInfo.SGP.Code) Then
            e.Description = "Invalid Tax Box assignment"
            Return False
        ElseIf (target.TaxBoxAssignmentType = Enumerations.TaxBoxAssignmentType.SalesIncludingTax OrElse _
                target.TaxBoxAssignmentType = Enumerations.TaxBoxAssignmentType.PurchasesIncludingTax) AndAlso _
           (UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.GBR.Code OrElse UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.MLS.Code OrElse UserDefaultManager.GetManager.CM.DatabaseCountry = CountryInfo.SGP.Code) Then
            e.Description = "Invalid Tax Box assignment"
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Tax-code assignments must be unique per tax code and assignment type. Account-type
    ''' assignments are not checked here; GLAccountNotInUse covers them.
    ''' </summary>
    Private Shared Function TaxBoxAssignmentIsValid(ByVal target As TaxBoxAssignment, ByVal e As RuleArgs) As Boolean

        If target.AccountType = Enumerations.TaxBoxAssignmentAccountType.TaxCode Then

            ' Excluding this object's own Id lets an existing row be saved again without matching
            ' itself. Example: with Id 5, TaxCodeId 7 and type 2, another row 9 that also has 7
            ' and 2 gives a count of 1 and the rule fails.
            Dim sql As String = String.Format("SELECT COUNT(1) FROM {0} WHERE {1} <> @Id AND {2} = @TaxCodeId AND {3} = @TaxBoxAssignmentTypeId", "[ba].[TaxBoxAssignment]", "TaxBoxAssignmentId", "TaxCodeId", "TaxBoxAssignmentTypeId")

            Dim params As New Dictionary(Of String, Object)
            params("@Id") = target.Id
            params("@TaxCodeId") = target.Account
            params("@TaxBoxAssignmentTypeId") = Convert.ToInt32(target.TaxBoxAssignmentType)

            If ScalarCommand.Execute(Of Integer)(sql, params) <> 0 Then
                e.Description = "Tax Box assignment already in use"
                Return False
            End If
        End If

        Return True

    End Function


    ''' <summary>
    ''' A general-ledger account may appear in only one assignment of any type or box. The query
    ''' counts other rows with the same AccountId.
    ''' </summary>
    Private Shared Function GLAccountNotInUse(ByVal target As TaxBoxAssignment, ByVal e As RuleArgs) As Boolean

        If target.AccountType = Enumerations.TaxBoxAssignmentAccountType.Account Then
            Dim sql As String = String.Format("SELECT COUNT(1) FROM {0} WHERE {1} <> @Id AND {2} = @AccountId", "[ba].[TaxBoxAssignment]", "TaxBoxAssignmentId", "AccountId")

            Dim params As New Dictionary(Of String, Object)
            params("@Id") = target.Id
            params("@AccountId") = target.Account

            If ScalarCommand.Execute(Of Integer)(sql, params) <> 0 Then
                e.Description = "General Ledger Account already in use"
                Return False
            End If

        End If

        Return True

    End Function

#End Region

#Region "Factory Methods"
    Private Sub New()
        ' force use of factory methods
    End Sub

    ''' <summary>
    ''' Checks add permission before going to the data portal. The account type passed in becomes
    ''' fixed for the life of the object.
    ''' </summary>
    Public Shared Function NewObject(ByVal type As Enumerations.TaxBoxAssignmentAccountType) As TaxBoxAssignment

        If Not CanAdd() Then
            Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(TaxBoxAssignment).[Name]))
        End If

        Return DataPortal.Create(Of TaxBoxAssignment)(New SingleCriteria(Of TaxBoxAssignment, Enumerations.TaxBoxAssignmentAccountType)(type))

    End Function

    Private Overloads Sub DataPortal_Create(ByVal criteria As SingleCriteria(Of TaxBoxAssignment, Enumerations.TaxBoxAssignmentAccountType))

        ' A new object gets an id from GetNextId. The rules use that id to exclude their own row
        ' until the merge procedure returns the stored id.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_AccountTypeProperty, criteria.Value)
        ' Account type gives assignment type 0, which CanWriteProperty then blocks from being
        ' changed. TaxCode gives 1 as the starting value.
        LoadProperty(_TaxBoxAssignmentTypeProperty, CType(If(criteria.Value = Enumerations.TaxBoxAssignmentAccountType.Account, 0, 1), Enumerations.TaxBoxAssignmentType))

        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Reads one row by id and throws DoesNotExistException when the row is absent. The rules are
    ''' checked at the end so that the cached details and any broken rules reflect the stored data.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxBoxAssignment, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using command As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                command.CommandType = CommandType.Text
                command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TaxBoxAssignmentId", "[ba].[TaxBoxAssignment]", "TaxBoxAssignmentId")
                command.Parameters.AddWithValue("@TaxBoxAssignmentId", criteria.Value)

                Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                    If dr.Read() = False Then
                        Throw New DoesNotExistException(GetType(TaxBoxAssignment))
                    End If

                    With dr

                        LoadProperty(_IdProperty, dr.GetInteger("TaxBoxAssignmentId"))

                        ' The row carries both id columns, and a positive AccountId marks an
                        ' account assignment. Example: AccountId 0 and TaxCodeId 7 gives the
                        ' TaxCode type with Account set to 7.
                        If dr.GetInteger("AccountId") > 0 Then
                            LoadProperty(_AccountTypeProperty, Enumerations.TaxBoxAssignmentAccountType.Account)
                            LoadProperty(_AccountProperty, dr.GetInteger("AccountId"))
                        Else
                            LoadProperty(_AccountTypeProperty, Enumerations.TaxBoxAssignmentAccountType.TaxCode)
                            LoadProperty(_AccountProperty, dr.GetInteger("TaxCodeId"))
                        End If
                        LoadProperty(_TaxBoxProperty, dr.GetInteger("TaxBoxId"))
                        LoadProperty(_TaxBoxAssignmentTypeProperty, dr.GetEnum(Of Enumerations.TaxBoxAssignmentType)("TaxBoxAssignmentTypeId"))

                        ' The audit fields come straight from the row. DoInsertUpdate keeps them
                        ' current after each save.
                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                    End With

                End Using
            End Using

            ' Runs the rules after the reader is closed but while the connection context is still
            ' open. The rules issue their own lookups and count queries.
            CheckRules(ValidationRuleState.OnFetch)

        End Using

    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Insert and update share a single merge procedure. The procedure works out from the id
    ''' whether to insert or update.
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
    ''' Writes the delete to the application log before running the stored procedure. Both happen
    ''' inside the same transaction scope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of TaxBoxAssignment, Integer))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

            Using command As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[ba].[deleteTaxBoxAssignment]"

                command.Parameters.AddWithValue("@TaxBoxAssignmentId", criteria.Value)

                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate()

        ' Use the current context because e.g. in case of refdoc the base class will take care of transaction
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using command As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                command.CommandType = CommandType.StoredProcedure
                command.CommandText = "[ba].[mergeTaxBoxAssignment]"

                ' InputOutput lets the procedure return the real stored id, which replaces the
                ' value from GetNextId on insert.
                Dim param As SqlClient.SqlParameter = command.Parameters.AddWithValue("@TaxBoxAssignmentId", Id)
                param.Direction = ParameterDirection.InputOutput

                Dim paramLastModifiedOn As SqlClient.SqlParameter = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                paramLastModifiedOn.Direction = ParameterDirection.InputOutput

                With command

                    ' Leaving out the unused id parameter lets the procedure treat it as absent,
                    ' which matches the fetch rule that a positive AccountId means an account
                    ' assignment.
                    If AccountType = Enumerations.TaxBoxAssignmentAccountType.Account Then
                        .Parameters.AddWithValue("@AccountId", Account)
                    Else
                        .Parameters.AddWithValue("@TaxCodeId", Account)
                    End If

                    .Parameters.AddWithValue("@TaxBoxId", TaxBox)
                    .Parameters.AddWithValue("@TaxBoxAssignmentTypeId", Convert.ToInt32(TaxBoxAssignmentType))
                    .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                End With

                command.ExecuteNonQuery()

                ' These reads depend on ExecuteNonQuery having filled the output values. A null
                ' returned in either one would make the DirectCast throw.
                LoadProperty(_IdProperty, DirectCast(param.Value, Integer))
                _LastModifiedDateTime = DirectCast(paramLastModifiedOn.Value, Date)
                _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

                ' IsNew is still true at this point during an insert, so the creation audit fields
                ' copy the modified values only on the first save.
                If Me.IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                ' Logs action value 1 for a new object and 2 otherwise, using the id just
                ' returned.
                ApplicationLog.WriteEntry(Me.Id, Me.GetType, CType(If(Me.IsNew, 1, 2), Enumerations.ApplicationLogAction))

            End Using

        End Using

    End Sub

#End Region

#End Region

#Region "Lockable Object"

    ''' <summary>
    ''' Example: box code T1 with account code 4000 gives "T1 - 4000 Account". For a tax code that
    ''' no longer resolves, the middle part is empty. The Account branch needs AccountDetails to
    ''' have been loaded by the rules.
    ''' </summary>
    Private ReadOnly Property Description() As String Implements ILockableObject.Description
        Get
            Return String.Format("{0} - {1} {2}", Me.TaxBoxDetails.Code, If(Me.AccountType = Enumerations.TaxBoxAssignmentAccountType.Account, Me.AccountDetails.Code, If(Me.GetTaxCode Is Nothing, "", Me.GetTaxCode().Code)), If(Me.AccountType = Enumerations.TaxBoxAssignmentAccountType.Account, "Account", "Tax Code"))
        End Get
    End Property

    Private ReadOnly Property ILockableObjectId() As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Read-only projection of the same table row, built as a child from a reader that an enclosing
''' list supplies.
''' </summary>
<Serializable()> _
Public Class TaxBoxAssignmentInfo
    Inherits CalvefenReadOnlyBase(Of TaxBoxAssignmentInfo)

#Region "Business Methods"

#Region "Properties"

    Private _Id As Int32
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return _Id
        End Get
    End Property

    Private _AccountType As Enumerations.TaxBoxAssignmentAccountType
    Public ReadOnly Property AccountType() As Enumerations.TaxBoxAssignmentAccountType
        Get
            Return _AccountType
        End Get
    End Property

    Private _Account As Int32
    Public ReadOnly Property Account() As Int32
        Get
            Return _Account
        End Get
    End Property

    ''' <summary>
    ''' Separate fields for the general-ledger account and the tax code. Whichever one does not
    ''' match AccountType is 0, while Account holds whichever id applies.
    ''' </summary>
    Private _GLAccount As Int32
    Public ReadOnly Property GLAccount() As Int32
        Get
            Return _GLAccount
        End Get
    End Property

    Private _TaxCode As Int32
    Public ReadOnly Property TaxCode() As Int32
        Get
            Return _TaxCode
        End Get
    End Property

    Private _TaxBox As Int32
    Public ReadOnly Property TaxBox() As Int32
        Get
            Return _TaxBox
        End Get
    End Property

    Private _TaxBoxAssignmentType As Enumerations.TaxBoxAssignmentType
    Public ReadOnly Property TaxBoxAssignmentType() As Enumerations.TaxBoxAssignmentType
        Get
            Return _TaxBoxAssignmentType
        End Get
    End Property

#End Region

#End Region

#Region "Factory Methods"

    Private Sub New()
        ' force use of factory methods
    End Sub

    ''' <summary>
    ''' Takes a reader already positioned on a row. The caller owns the reader and its advancement.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxBoxAssignmentInfo

        Return DataPortal.FetchChild(Of TaxBoxAssignmentInfo)(dr)

    End Function

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

        With dr

            _Id = .GetInteger("TaxBoxAssignmentId")

            ' Uses the same rule as the editable fetch: a positive AccountId means Account, and
            ' anything else means TaxCode.
            _AccountType = If(.GetInteger("AccountId") > 0, Enumerations.TaxBoxAssignmentAccountType.Account, Enumerations.TaxBoxAssignmentAccountType.TaxCode)

            Select Case _AccountType
                Case Enumerations.TaxBoxAssignmentAccountType.Account
                    _Account = .GetInteger("AccountId")
                    _GLAccount = .GetInteger("AccountId")
                    _TaxCode = 0
                Case Enumerations.TaxBoxAssignmentAccountType.TaxCode
                    _Account = .GetInteger("TaxCodeId")
                    _TaxCode = .GetInteger("TaxCodeId")
                    _GLAccount = 0
            End Select

            _TaxBox = .GetInteger("TaxBoxId")
            _TaxBoxAssignmentType = .GetEnum(Of Enumerations.TaxBoxAssignmentType)("TaxBoxAssignmentTypeId")

        End With

    End Sub

#End Region

End Class

End Namespace
