Imports Csla
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Debtors
    ''' <summary>
    ''' Holds a customer group: a code, a description, a currency and seven general ledger control
    ''' accounts, built on the CSLA business base so that property access, validation and saving all
    ''' go through the data portal. Each property is backed by a registered PropertyInfo field and
    ''' read or written through GetProperty and SetProperty, while the data portal methods fill the
    ''' fields with LoadProperty straight from the [dr].[CustomerGroup] row. Validation rules check
    ''' each control account against the ledger and warn when a saved account has been changed, and
    ''' the currency becomes read-only once any customer refers to the group. Inserts and updates
    ''' share one merge stored procedure inside a transaction scope, and each create, update and
    ''' delete is written to the application log.
    ''' </summary>
    <Serializable()> Public Class CustomerGroup
        Inherits Core.CalvefenBusinessBase(Of CustomerGroup)
        Implements Core.ILockableObject

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Callers can only read this value; it is set through LoadProperty in create, in fetch and
        ''' after the merge procedure, so the key the procedure hands back replaces the value taken
        ''' from GetNextId.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The lambda registers the property under the Id member's own name; every backing field
        ''' below follows the same pattern, and CanWriteProperty and CheckOriginalAccount match rule
        ''' and property names against these Name values.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Must be present and at most 25 characters; AddBusinessRules also rejects a code that
        ''' another group in [dr].[CustomerGroup] already uses.
        ''' </summary>
        <Validation.Required()> _
        <Validation.StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        <Validation.Required()> _
        <Validation.StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Can be written only while no customer row points at this group, as decided in
        ''' CanWriteProperty; new groups start with currency 1.
        ''' </summary>
        <Validation.Required()> _
        Public Property Currency() As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)

        <Validation.Required()> _
        Public Property DebtorControl() As Integer
            Get
                Return GetProperty(_DebtorControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DebtorControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DebtorControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DebtorControl)

        ''' <summary>
        ''' Unlike the other control accounts it has no Required attribute, yet it still gets the
        ''' balance sheet warning, the ledger account rule and the changed-account warning.
        ''' </summary>
        Public Property DepositControl() As Integer
            Get
                Return GetProperty(_DepositControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DepositControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DepositControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DepositControl)

        <Validation.Required()> _
        Public Property DiscountControl() As Integer
            Get
                Return GetProperty(_DiscountControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DiscountControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DiscountControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DiscountControl)

        <Validation.Required()> _
        Public Property RetentionControl() As Integer
            Get
                Return GetProperty(_RetentionControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_RetentionControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _RetentionControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RetentionControl)

        <Validation.Required()> _
        Public Property WithholdingControl() As Integer
            Get
                Return GetProperty(_WithholdingControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_WithholdingControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _WithholdingControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.WithholdingControl)

        <Validation.Required()> _
        Public Property TaxOnInvoiceControl() As Integer
            Get
                Return GetProperty(_TaxOnInvoiceControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxOnInvoiceControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TaxOnInvoiceControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxOnInvoiceControl)

        <Validation.Required()> _
        Public Property VoluntaryControl() As Integer
            Get
                Return GetProperty(_VoluntaryControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_VoluntaryControlProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _VoluntaryControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.VoluntaryControl)

        ''' <summary>
        ''' New groups start active; saving an existing group with this set to False first calls the
        ''' inactive check in DoInsertUpdate.
        ''' </summary>
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

#End Region

        ''' <summary>
        ''' Blocks writes to Currency once the group is in use and passes every other property, and
        ''' Currency on an unused group, to the base authorization check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_CurrencyProperty.Name) Then
                ' Queries the database on every write check for Currency, and one matching
                ' customer is enough; for example, if group 7 has any row in [dr].[Customer] with
                ' GroupId 7, Currency turns read-only for group 7.
                If Core.Data.ScalarCommand.Execute(Of Boolean)("SELECT TOP 1 CAST(1 AS BIT) AS HasRecord FROM [dr].[Customer] WHERE GroupId = @GroupId",
                                                               "@GroupId", Id) Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Rules are added after the base rules and all use priority 5, so they run as one tier
        ''' once the attribute rules for required fields and string length have been registered by
        ''' the base.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Checks the Code column of [dr].[CustomerGroup] for duplicates, passing
            ' CustomerGroupId as the key column so that the group's own saved row does not count
            ' against it.
            ValidationRules.AddRule(Of Validation.CommonRules.NoDuplicatesAllowedArgs)(
                AddressOf Validation.CommonRules.NoDuplicatesAllowed,
                New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[dr].[CustomerGroup]", "Code", "CustomerGroupId", Nothing),
                5)

            ' Each balance sheet control account gets a warning rule for its account type; the
            ' discount account, four lines down, is the one checked as a profit and loss account
            ' instead.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _DebtorControlProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _DepositControlProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _TaxOnInvoiceControlProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ProfitAndLossAccountWarning, _DiscountControlProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _WithholdingControlProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _VoluntaryControlProperty, 5)
            ValidationRules.AddRule(AddressOf Validation.CommonRules.BalanceSheetAccountWarning, _RetentionControlProperty, 5)

            ' Six control accounts must be valid ledger accounts that allow automatic postings;
            ' VoluntaryControl is not in this set, although it still gets the account-type and
            ' changed-account warnings.
            ValidationRules.AddRule(Of Validation.CommonRules.ValidGeneralLedgerAccountArgs)(
                AddressOf Validation.CommonRules.ValidGeneralLedgerAccount,
                New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_DebtorControlProperty) With {.RequireAllowAutomaticPostings = True},
                5)
            ValidationRules.AddRule(Of Validation.CommonRules.ValidGeneralLedgerAccountArgs)(
                AddressOf Validation.CommonRules.ValidGeneralLedgerAccount,
                New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_DepositControlProperty) With {.RequireAllowAutomaticPostings = True},
                5)
            ValidationRules.AddRule(Of Validation.CommonRules.ValidGeneralLedgerAccountArgs)(
                AddressOf Validation.CommonRules.ValidGeneralLedgerAccount,
                New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_TaxOnInvoiceControlProperty) With {.RequireAllowAutomaticPostings = True},
                5)
            ValidationRules.AddRule(Of Validation.CommonRules.ValidGeneralLedgerAccountArgs)(
                AddressOf Validation.CommonRules.ValidGeneralLedgerAccount,
                New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_DiscountControlProperty) With {.RequireAllowAutomaticPostings = True},
                5)
            ValidationRules.AddRule(Of Validation.CommonRules.ValidGeneralLedgerAccountArgs)(
                AddressOf Validation.CommonRules.ValidGeneralLedgerAccount,
                New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_WithholdingControlProperty) With {.RequireAllowAutomaticPostings = True},
                5)
            ValidationRules.AddRule(Of Validation.CommonRules.ValidGeneralLedgerAccountArgs)(
                AddressOf Validation.CommonRules.ValidGeneralLedgerAccount,
                New Validation.CommonRules.ValidGeneralLedgerAccountArgs(_RetentionControlProperty) With {.RequireAllowAutomaticPostings = True},
                5)

            ' The changed-account warning is attached to all seven control accounts and does
            ' nothing for groups that have not been saved yet.
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _DebtorControlProperty, 5)
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _DepositControlProperty, 5)
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _DiscountControlProperty, 5)
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _RetentionControlProperty, 5)
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _TaxOnInvoiceControlProperty, 5)
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _VoluntaryControlProperty, 5)
            ValidationRules.AddRule(AddressOf CheckOriginalAccount, _WithholdingControlProperty, 5)

            ' The currency is validated by a shared rule in the same priority tier as the account
            ' rules.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidCurrency, _CurrencyProperty, 5)
        End Sub

        ''' <summary>
        ''' Returns True when the account passes and False when the value on the object differs from
        ''' the one stored for this group in the database, which then shows as the warning set
        ''' below.
        ''' </summary>
        Private Shared Function CheckOriginalAccount(target As CustomerGroup, e As Csla.Validation.RuleArgs) As Boolean
            ' Skipped for new objects, since they have no stored row to compare with, and whenever
            ' RuleState converts to True.
            If CBool(target.RuleState) OrElse target.IsNew() Then
                Return True
            End If

            ' Severity and text are set before the query, so a False result is reported as a
            ' warning and does not block saving the way an error would.
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "This account has been changed.  Adjustment postings may be required"

            ' Despite its name this variable receives the current property value from the object;
            ' the stored value comes from the query below.
            Dim originalAccount As Integer
            ' The same parameter dictionary serves every branch, because each query filters on the
            ' group's own Id.
            Dim originalAccountParams As New Dictionary(Of String, Object)
            originalAccountParams.Add("@CustomerGroupId", target.Id)
            ' The placeholders take the column, the table and the key column; each branch below
            ' fills them in for one control account.
            Dim originalAccountSql As String = "SELECT {0} AS AccountID FROM {1} WHERE {2} = @CustomerGroupId"

            ' Picks the database column that matches the property the rule is running for; for
            ' example, DiscountControl gives "SELECT DiscountsAccountId AS AccountID FROM
            ' [dr].[CustomerGroup] WHERE CustomerGroupId = @CustomerGroupId".
            Select Case e.PropertyName
                Case _DebtorControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "DebtorsAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.DebtorControl

                Case _DepositControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "DepositAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.DepositControl

                Case _DiscountControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "DiscountsAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.DiscountControl

                Case _TaxOnInvoiceControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "TaxOnInvoiceAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.TaxOnInvoiceControl

                Case _VoluntaryControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "VoluntaryAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.VoluntaryControl

                Case _WithholdingControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "WithholdingAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.WithholdingControl

                Case _RetentionControlProperty.Name
                    originalAccountSql = String.Format(originalAccountSql, "RetentionAccountId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    originalAccount = target.RetentionControl
            End Select


            ' Worked case: with 1200 stored and the user choosing 1300, the comparison is False
            ' and the warning about adjustment postings appears; setting the value back to 1200
            ' clears it.
            Return Core.Data.ScalarCommand.Execute(Of Integer)(originalAccountSql, originalAccountParams) = originalAccount
        End Function

        Private Sub New()
            'force usage of factory methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Turns a group code into its Id with a scalar query, then loads the full object through
        ''' the Id-based GetObject overload, so both lookups return the same fetched state.
        ''' </summary>
        Public Overloads Shared Function GetObject(code As String) As CustomerGroup
            Dim lId? As Integer = Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CustomerGroupId", "[dr].[CustomerGroup]", "Code"), "@Code", code)
            ' A code with no matching row yields no value and ends in DoesNotExistException rather
            ' than a Nothing result.
            If lId IsNot Nothing AndAlso lId.HasValue Then
                Return GetObject(lId.Value)
            Else
                Throw New DoesNotExistException(GetType(CustomerGroup))
            End If
        End Function

        ''' <summary>
        ''' The Id, active flag and currency are loaded before the base create runs, so they are in
        ''' place before the base logic sees the object.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' Loaded with LoadProperty because Id has no setter; the merge procedure may replace
            ' it on insert.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_CurrencyProperty, 1)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Fetches the single row whose CustomerGroupId matches the criteria and copies every
        ''' column into its property, throwing if no row exists.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerGroup, Integer))

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerGroupId", "[dr].[CustomerGroup]", "CustomerGroupId")
                    command.Parameters.AddWithValue("@CustomerGroupId", criteria.Value)

                    ' The ExtendedSafeDataReader wrapper supplies the typed getters used below for
                    ' each column.
                    Using reader As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        ' A missing row raises DoesNotExistException, matching the code-based
                        ' GetObject, so callers never receive a half-loaded object.
                        If Not reader.Read Then
                            Throw New DoesNotExistException(GetType(CustomerGroup))
                        Else
                            With reader
                                ' The Id is loaded from the row rather than from the criteria, so
                                ' the object carries the stored key.
                                LoadProperty(_IdProperty, .GetInteger("CustomerGroupId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                                LoadProperty(_DebtorControlProperty, .GetInteger("DebtorsAccountId"))
                                LoadProperty(_DepositControlProperty, .GetInteger("DepositAccountId"))
                                LoadProperty(_DiscountControlProperty, .GetInteger("DiscountsAccountId"))
                                LoadProperty(_RetentionControlProperty, .GetInteger("RetentionAccountId"))
                                LoadProperty(_TaxOnInvoiceControlProperty, .GetInteger("TaxOnInvoiceAccountId"))
                                LoadProperty(_WithholdingControlProperty, .GetInteger("WithholdingAccountId"))
                                LoadProperty(_VoluntaryControlProperty, .GetInteger("VoluntaryAccountId"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                ' The audit fields are assigned directly to the base class's
                                ' fields, since they are not registered properties.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            End With
                        End If
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, and each runs inside a TransactionScope, so the
        ''' merge and its log entry commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Deletes by criteria through [dr].[deleteCustomerGroup] inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of CustomerGroup, Integer))
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' The delete is logged before the stored procedure runs; if the procedure fails,
                ' the log entry is part of the same transaction scope.
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Core.Enumerations.ApplicationLogAction.Delete)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[deleteCustomerGroup]"
                    command.Parameters.AddWithValue("@CustomerGroupId", criteria.Value)

                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#Region "Data Helper"

        ''' <summary>
        ''' Saves new and existing groups through one merge stored procedure and then copies back
        ''' the key and audit values the procedure returns.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' Only existing groups being switched to inactive are checked here, with True as
                ' the third argument; new groups skip this step even when saved inactive.
                If Not IsNew AndAlso Not Me.Active Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(CustomerGroup), Id, True)
                End If

                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[mergeCustomerGroup]"
                    ' InputOutput lets the procedure receive the current Id and return the stored
                    ' one, which matters on insert when the stored key can differ from the value
                    ' GetNextId gave.
                    Dim p0 = command.Parameters.AddWithValue("@CustomerGroupId", Me.Id)
                    p0.Direction = ParameterDirection.InputOutput

                    ' The timestamp is sent as the local time now and read back afterwards, so the
                    ' object holds whatever value the procedure stored.
                    Dim p1 = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    p1.Direction = ParameterDirection.InputOutput

                    With command.Parameters
                        .AddWithValue("@Code", Me.Code)
                        .AddWithValue("@Description", Me.Description)
                        .AddWithValue("@CurrencyId", Me.Currency)
                        .AddWithValue("@DebtorsAccountId", Me.DebtorControl)
                        .AddWithValue("@DepositAccountId", Me.DepositControl)
                        .AddWithValue("@DiscountsAccountId", Me.DiscountControl)
                        .AddWithValue("@RetentionAccountId", Me.RetentionControl)
                        .AddWithValue("@TaxOnInvoiceAccountId", Me.TaxOnInvoiceControl)
                        .AddWithValue("@WithholdingAccountId", Me.WithholdingControl)
                        .AddWithValue("@VoluntaryAccountId", Me.VoluntaryControl)
                        .AddWithValue("@IsActive", Me.Active)

                        ' The user name comes from the current principal and is reused below to
                        ' fill the audit fields on the object.
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With
                    command.ExecuteNonQuery()

                    ' Reloads the key from the output parameter; a procedure that leaves it unset
                    ' would make CInt fail here.
                    LoadProperty(_IdProperty, CInt(p0.Value))

                    _LastModifiedDateTime = CDate(p1.Value)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    ' IsNew is still True during DataPortal_Insert, since the data portal marks
                    ' the object old only after this method returns, so creation audit fields are
                    ' set just for inserts.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The same IsNew test chooses between a Create and an Update log entry, using
                    ' the Id the procedure returned.
                    Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType(), CType(IIf(IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Update), Core.Enumerations.ApplicationLogAction))
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region "ILockableObject"

        ''' <summary>
        ''' Explicit interface members route ILockableObject callers to the public Description and
        ''' Id without adding new public members to the class.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements Core.ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements Core.ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class
End Namespace
