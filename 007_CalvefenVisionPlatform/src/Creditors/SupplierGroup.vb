' Defines a supplier group business object with a code, a description, a currency, an active flag
' and five control-account IDs, all held as registered CSLA properties. Validation rules
' registered in AddBusinessRules enforce a unique code, account-type and posting rules on each
' control account, and a warning when a saved group's account changes. The factory and data-portal
' methods load one row by ID or by code, save through a single merge stored procedure, and delete
' through a stored procedure. Every save and delete also writes an application log entry. Once
' suppliers reference the group, its currency can no longer be written.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Creditors

    <Serializable()> _
    Public Class SupplierGroup
        Inherits CalvefenBusinessBase(Of SupplierGroup)
        Implements ILockableObject

#Region " Business Methods "

        ''' <summary>
        ''' The ID is only ever loaded, either from the fetched row or from the merge procedure's
        ''' output, so it has no public setter.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The business code that users see; a rule in AddBusinessRules also keeps it unique across
        ''' the supplier group table.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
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

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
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

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Currency ID for the group; DataPortal_Create defaults it, and CanWriteProperty locks it
        ''' once any supplier belongs to the group.
        ''' </summary>
        Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        <Required()> _
        Public Property Currency() As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Each of the five control properties holds a general ledger account ID and maps to its
        ''' own *AccountId column in fetch and save.
        ''' </summary>
        Private Shared ReadOnly _CreditorControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CreditorControl)
        <Required()> _
        Public Property CreditorControl() As Integer
            Get
                Return GetProperty(_CreditorControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CreditorControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DiscountControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DiscountControl)
        <Required()> _
        Public Property DiscountControl() As Integer
            Get
                Return GetProperty(_DiscountControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DiscountControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WithholdingControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.WithholdingControl)
        <Required()> _
        Public Property WithholdingControl() As Integer
            Get
                Return GetProperty(_WithholdingControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_WithholdingControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TaxOnInvoiceControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxOnInvoiceControl)
        <Required()> _
        Public Property TaxOnInvoiceControl() As Integer
            Get
                Return GetProperty(_TaxOnInvoiceControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxOnInvoiceControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _VoluntaryControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.VoluntaryControl)
        <Required()> _
        Public Property VoluntaryControl() As Integer
            Get
                Return GetProperty(_VoluntaryControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_VoluntaryControlProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Authorization hook that makes Currency read-only once at least one supplier row carries
        ''' this group's ID. The query runs on every call for Currency, so each check costs a
        ''' database round trip. Any other property falls through to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_CurrencyProperty.Name) _
                AndAlso ScalarCommand.Execute(Of Boolean)("SELECT TOP 1 CAST(1 AS BIT) AS HasRecord FROM [cr].[Supplier] WHERE GroupId = @GroupId", "@GroupId", Id) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Code must not already exist in the Code column of the supplier group table; the last
            ' argument names the key column, so the rule can tell this group's own row apart from
            ' other rows.
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[cr].[SupplierGroup]", "Code", "SupplierGroupId"))
            ' Four control accounts get a balance-sheet warning rule; only the discount account
            ' uses the profit-and-loss rule.
            ValidationRules.AddRule(AddressOf BalanceSheetAccountWarning, _CreditorControlProperty)
            ValidationRules.AddRule(AddressOf BalanceSheetAccountWarning, _TaxOnInvoiceControlProperty)
            ValidationRules.AddRule(AddressOf ProfitAndLossAccountWarning, _DiscountControlProperty)
            ValidationRules.AddRule(AddressOf BalanceSheetAccountWarning, _WithholdingControlProperty)
            ValidationRules.AddRule(AddressOf BalanceSheetAccountWarning, _VoluntaryControlProperty)


            ' Every control account must also be a valid ledger account that allows automatic
            ' postings.
            ValidationRules.AddRule(Of Object, ValidGeneralLedgerAccountArgs)(AddressOf ValidGeneralLedgerAccount, New ValidGeneralLedgerAccountArgs(_CreditorControlProperty) With {.RequireAllowAutomaticPostings = True})
            ValidationRules.AddRule(Of Object, ValidGeneralLedgerAccountArgs)(AddressOf ValidGeneralLedgerAccount, New ValidGeneralLedgerAccountArgs(_TaxOnInvoiceControlProperty) With {.RequireAllowAutomaticPostings = True})
            ValidationRules.AddRule(Of Object, ValidGeneralLedgerAccountArgs)(AddressOf ValidGeneralLedgerAccount, New ValidGeneralLedgerAccountArgs(_DiscountControlProperty) With {.RequireAllowAutomaticPostings = True})
            ValidationRules.AddRule(Of Object, ValidGeneralLedgerAccountArgs)(AddressOf ValidGeneralLedgerAccount, New ValidGeneralLedgerAccountArgs(_VoluntaryControlProperty) With {.RequireAllowAutomaticPostings = True})
            ValidationRules.AddRule(Of Object, ValidGeneralLedgerAccountArgs)(AddressOf ValidGeneralLedgerAccount, New ValidGeneralLedgerAccountArgs(_WithholdingControlProperty) With {.RequireAllowAutomaticPostings = True})
            ' Change detection runs for all five accounts; see CheckOriginalAccount for when it
            ' warns.
            ValidationRules.AddRule(Of SupplierGroup)(AddressOf CheckOriginalAccount, _CreditorControlProperty)
            ValidationRules.AddRule(Of SupplierGroup)(AddressOf CheckOriginalAccount, _DiscountControlProperty)
            ValidationRules.AddRule(Of SupplierGroup)(AddressOf CheckOriginalAccount, _TaxOnInvoiceControlProperty)
            ValidationRules.AddRule(Of SupplierGroup)(AddressOf CheckOriginalAccount, _VoluntaryControlProperty)
            ValidationRules.AddRule(Of SupplierGroup)(AddressOf CheckOriginalAccount, _WithholdingControlProperty)

            ValidationRules.AddRule(Of Object)(AddressOf ValidCurrency, _CurrencyProperty)
        End Sub

        ''' <summary>
        ''' Raises a warning, not an error, when a control account on a saved group differs from the
        ''' value stored in the database. New groups and passes outside the property-changed rule state
        ''' always pass. Each check costs one database round trip.
        ''' </summary>
        Private Shared Function CheckOriginalAccount(target As SupplierGroup, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.IsNew Then
                Return True
            End If
            ' Severity and text are set before the query, so a failing result is shown as a
            ' warning and does not block the save.
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "This account has been changed.  Adjustment postings may be required"
            Dim parameters As New Dictionary(Of String, Object)
            parameters.Add("@SupplierGroupId", target.Id)
            ' The column name is filled in below by matching the property name; only the parameter
            ' value comes from the object.
            Dim sqlStatement As String = "SELECT {0} AS AccountID FROM {1} WHERE {2} = @SupplierGroupId"
            Dim oldId As Integer
            Select Case e.PropertyName
                Case _CreditorControlProperty.Name
                    sqlStatement = String.Format(sqlStatement, "CreditorsAccountId", "[cr].[SupplierGroup]", "SupplierGroupId")
                    oldId = target.CreditorControl
                Case _DiscountControlProperty.Name
                    sqlStatement = String.Format(sqlStatement, "DiscountsAccountId", "[cr].[SupplierGroup]", "SupplierGroupId")
                    oldId = target.DiscountControl
                Case _TaxOnInvoiceControlProperty.Name
                    sqlStatement = String.Format(sqlStatement, "TaxOnInvoiceAccountId", "[cr].[SupplierGroup]", "SupplierGroupId")
                    oldId = target.TaxOnInvoiceControl
                Case _VoluntaryControlProperty.Name
                    sqlStatement = String.Format(sqlStatement, "VoluntaryAccountId", "[cr].[SupplierGroup]", "SupplierGroupId")
                    oldId = target.VoluntaryControl
                Case _WithholdingControlProperty.Name
                    sqlStatement = String.Format(sqlStatement, "WithholdingAccountId", "[cr].[SupplierGroup]", "SupplierGroupId")
                    oldId = target.WithholdingControl
            End Select
            ' Returns True when the stored column equals the property's current value. For
            ' example, stored 4010 and current 4020 gives False, and the warning appears.
            Return ScalarCommand.Execute(Of Int32)(sqlStatement, parameters) = oldId
        End Function

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' A private constructor forces creation through the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves a code to its ID with a scalar query and then loads the group through the
        ''' ID-based GetObject. If the query yields no value, the nullable ID has no value and
        ''' DoesNotExistException is thrown.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As SupplierGroup
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "SupplierGroupId", "[cr].[SupplierGroup]", "Code"), "@Code", code)
            If id.HasValue Then Return GetObject(id.Value)
            Throw New DoesNotExistException(GetType(SupplierGroup))
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' LoadProperty sets the defaults without running validation rules or marking the
            ' fields dirty; currency 1 and Active = True apply before the base create runs.
            LoadProperty(_CurrencyProperty, 1)
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads exactly the row whose SupplierGroupId matches the criteria. If there is no row,
        ''' DoesNotExistException is thrown before any property is touched.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierGroup, Integer))
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The table and column names are fixed strings, and the ID is passed as a
                    ' parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierGroupId", "[cr].[SupplierGroup]", "SupplierGroupId")
                    cmd.Parameters.AddWithValue("@SupplierGroupId", criteria.Value)
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not reader.Read Then
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                        With reader
                            ' Each column maps one to one onto its registered property. The four
                            ' audit columns go into the inherited backing fields instead, because
                            ' they are not registered properties.
                            LoadProperty(_IdProperty, .GetInteger("SupplierGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                            LoadProperty(_CreditorControlProperty, .GetInteger("CreditorsAccountId"))
                            LoadProperty(_DiscountControlProperty, .GetInteger("DiscountsAccountId"))
                            LoadProperty(_WithholdingControlProperty, .GetInteger("WithholdingAccountId"))
                            LoadProperty(_TaxOnInvoiceControlProperty, .GetInteger("TaxOnInvoiceAccountId"))
                            LoadProperty(_VoluntaryControlProperty, .GetInteger("VoluntaryAccountId"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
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
        ''' Insert and update share DoInsertUpdate, because the merge procedure handles both cases;
        ''' each call runs inside a TransactionScope.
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
        ''' Logs the delete and then runs the delete procedure, both inside one TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SupplierGroup, Integer))
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The log entry is written before the procedure runs, so the ID in the criteria is
                ' logged even though the row is about to disappear.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd As SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deleteSupplierGroup]"
                    cmd.Parameters.AddWithValue("@SupplierGroupId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the group through one merge procedure. An existing group that is being saved as
        ''' inactive must first pass InactiveDeleteRule.CanMakeRecordInactive. After the save, the
        ''' ID and the audit fields are refreshed from the procedure's output and a log entry is
        ''' written.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' New groups skip the inactivity check, so only an existing active group that is
                ' being switched off is checked.
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(SupplierGroup), Id, True)
                End If
                Using cmd As SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergeSupplierGroup]"
                    ' InputOutput lets the procedure return the ID it assigns; a new group's
                    ' current ID goes in, and the stored ID comes back.
                    Dim idParameter = cmd.Parameters.AddWithValue("@SupplierGroupId", Id)
                    idParameter.Direction = ParameterDirection.InputOutput

                    ' The local time is sent in, and the procedure's value is read back, so the
                    ' object keeps whatever timestamp the database stored.
                    Dim lastModifiedDateTimeParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedDateTimeParameter.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@CurrencyId", Currency)
                        .AddWithValue("@CreditorsAccountId", CreditorControl)
                        .AddWithValue("@DiscountsAccountId", DiscountControl)
                        .AddWithValue("@WithholdingAccountId", WithholdingControl)
                        .AddWithValue("@TaxOnInvoiceAccountId", TaxOnInvoiceControl)
                        .AddWithValue("@VoluntaryAccountId", VoluntaryControl)
                        .AddWithValue("@IsActive", Active)
                        ' The current user name is sent to the procedure and also kept locally
                        ' after the save.
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With
                    cmd.ExecuteNonQuery()
                    ' The returned ID replaces the old one, so a newly inserted group carries its
                    ' database key from here on.
                    LoadProperty(_IdProperty, CInt(idParameter.Value))
                    _LastModifiedDateTime = CDate(lastModifiedDateTimeParameter.Value)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    ' IsNew is still True at this point during an insert, so creation audit fields
                    ' copy the modification values only for the first save.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    ' The same IsNew test chooses whether the log records an Insert or an Update.
                    ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region

#Region " ILockableObject Implementation "

        ''' <summary>
        ''' The explicit private implementation exposes Description to ILockableObject without
        ''' adding a second public member.
        ''' </summary>
        Private ReadOnly Property Description1() As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        ''' <summary>
        ''' This returns the same value as the overridden Id, now through the ILockableObject
        ''' interface.
        ''' </summary>
        Private ReadOnly Property Id1() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class

End Namespace
