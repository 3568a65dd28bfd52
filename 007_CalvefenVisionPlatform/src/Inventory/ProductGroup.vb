' Defines a serializable CSLA business object for an inventory product group, holding a code, a
' description, an active flag and a set of general-ledger account ids used when inventory posts by
' product group. Account fields can be written and are validated only when
' Defaults.IC.PostByMethod contains ProductGroup, and the labour and overhead accounts also need
' the manufacturing module right. DataPortal_Fetch loads one row of [ic].[ProductGroup] and then
' re-runs the account rules. DoInsertUpdate sends every field to a merge stored procedure and
' reads back the id and timestamp. CheckOriginalAccount compares each loaded account with its
' stored column, so a changed account raises a warning about adjustment postings.
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Inventory
''' <summary>
''' Marked Serializable so the CSLA data portal can move the object between client and server.
''' </summary>
<Serializable()> _
Public Class ProductGroup
    Inherits CalvefenBusinessBase(Of ProductGroup)
    Implements ILockableObject

#Region " Properties "
    ''' <summary>
    ''' Id is read-only to callers. It is set only through LoadProperty: in DataPortal_Create, in
    ''' DataPortal_Fetch, and after the merge procedure returns the stored key.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return GetProperty(Of Int32)(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Code is required and at most 25 characters. A priority-5 rule in AddBusinessRules also
    ''' checks it for duplicates in [ic].[ProductGroup], and GetObject(code) looks a group up by
    ''' this value.
    ''' </summary>
    <[Required](), StringLength(25)> _
    Public Property Code() As String
        Get
            Return GetProperty(Of String)(_CodeProperty)
        End Get
        Set(value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' Description is required and at most 50 characters. It is also exposed as the ILockableObject
    ''' description.
    ''' </summary>
    <[Required](), StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(Of String)(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

#Region " Account Properties "

    ''' <summary>
    ''' Account properties hold general-ledger account ids as Int32, and the rules below treat 0 as
    ''' no account selected. SalesControl is stored in the SalesAccountId column.
    ''' </summary>
    Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.SalesControl)
    Public Property SalesControl() As Int32
        Get
            Return GetProperty(Of Int32)(_SalesControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_SalesControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.PurchasesControl)
    Public Property PurchasesControl() As Int32
        Get
            Return GetProperty(Of Int32)(_PurchasesControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_PurchasesControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.ClosingInventoryControl)
    Public Property ClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_ClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_ClosingInventoryControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This property and the other cost properties down to VarianceClosingInventoryControl are
    ''' loaded and saved but have no validation rules. PurchasesClosingInventoryControl is stored in
    ''' the CostOfPurchaseAccountId column.
    ''' </summary>
    Private Shared ReadOnly _PurchasesClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.PurchasesClosingInventoryControl)
    Public Property PurchasesClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_PurchasesClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_PurchasesClosingInventoryControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored in the CostOfSaleAccountId column, not in a column with the property's own name.
    ''' </summary>
    Private Shared ReadOnly _SalesClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.SalesClosingInventoryControl)
    Public Property SalesClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_SalesClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_SalesClosingInventoryControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ManufacturingClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.ManufacturingClosingInventoryControl)
    Public Property ManufacturingClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_ManufacturingClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_ManufacturingClosingInventoryControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _JobClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.JobClosingInventoryControl)
    Public Property JobClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_JobClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_JobClosingInventoryControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ServiceClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.ServiceClosingInventoryControl)
    Public Property ServiceClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_ServiceClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_ServiceClosingInventoryControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored in the CostOfInventoryAccountId column.
    ''' </summary>
    Private Shared ReadOnly _VarianceClosingInventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.VarianceClosingInventoryControl)
    Public Property VarianceClosingInventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_VarianceClosingInventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_VarianceClosingInventoryControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' InventoryControl is covered by PostingAccountRequired and by the balance-sheet rule, not by
    ''' the profit-and-loss rule that applies to the sales, purchases and closing-inventory
    ''' accounts.
    ''' </summary>
    Private Shared ReadOnly _InventoryControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.InventoryControl)
    Public Property InventoryControl() As Int32
        Get
            Return GetProperty(Of Int32)(_InventoryControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_InventoryControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SalesAccrualControl and PurchasesAccrualControl get the balance-sheet check and the
    ''' changed-account warning but are not covered by PostingAccountRequired.
    ''' </summary>
    Private Shared ReadOnly _SalesAccrualControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.SalesAccrualControl)
    Public Property SalesAccrualControl() As Int32
        Get
            Return GetProperty(Of Int32)(_SalesAccrualControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_SalesAccrualControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PurchasesAccrualControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.PurchasesAccrualControl)
    Public Property PurchasesAccrualControl() As Int32
        Get
            Return GetProperty(Of Int32)(_PurchasesAccrualControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_PurchasesAccrualControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' JobAccrualControl and ServiceAccrualControl carry no validation rules; they are only loaded
    ''' and saved.
    ''' </summary>
    Private Shared ReadOnly _JobAccrualControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.JobAccrualControl)
    Public Property JobAccrualControl() As Int32
        Get
            Return GetProperty(Of Int32)(_JobAccrualControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_JobAccrualControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ServiceAccrualControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.ServiceAccrualControl)
    Public Property ServiceAccrualControl() As Int32
        Get
            Return GetProperty(Of Int32)(_ServiceAccrualControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_ServiceAccrualControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered with the friendly name DirectLabourControl and a default of 0.
    ''' </summary>
    Private Shared ReadOnly _LabourControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.LabourControl, "DirectLabourControl", 0)
    ''' <summary>
    ''' Writable only when PostByMethod contains ProductGroup and the manufacturing module is
    ''' licensed (see CanWriteProperty). The same two conditions gate its validation rules.
    ''' </summary>
    Public Property LabourControl() As Int32
        Get
            Return GetProperty(Of Int32)(_LabourControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_LabourControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _LabourAccrualControlProperty As PropertyInfo(Of Int32) = _
           RegisterProperty(Of Int32)(Function(c) c.LabourAccrualControl)
    Public Property LabourAccrualControl() As Int32
        Get
            Return GetProperty(Of Int32)(_LabourAccrualControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_LabourAccrualControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered with the friendly name DirectOverheadControl and a default of 0.
    ''' </summary>
    Private Shared ReadOnly _OverheadControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.OverheadControl, "DirectOverheadControl", 0)
    ''' <summary>
    ''' Writable and validated under the same posting-method and manufacturing-licence conditions as
    ''' LabourControl.
    ''' </summary>
    Public Property OverheadControl() As Int32
        Get
            Return GetProperty(Of Int32)(_OverheadControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_OverheadControlProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _OverheadAccrualControlProperty As PropertyInfo(Of Int32) = _
        RegisterProperty(Of Int32)(Function(c) c.OverheadAccrualControl)
    Public Property OverheadAccrualControl() As Int32
        Get
            Return GetProperty(Of Int32)(_OverheadAccrualControlProperty)
        End Get
        Set(value As Int32)
            SetProperty(_OverheadAccrualControlProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' IsActive starts as True in DataPortal_Create. Clearing it on an existing group triggers the
    ''' InactiveDeleteRule check in DoInsertUpdate before saving. It stays writable even when the
    ''' account fields are locked.
    ''' </summary>
    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = _
           RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Public Property IsActive() As Boolean
        Get
            Return GetProperty(Of Boolean)(_IsActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IsActiveProperty, value)
        End Set
    End Property
#End Region

#Region " Authorization Rules "


    ''' <summary>
    ''' Two-stage gate on top of the base authorization. Code, Description and IsActive always reach
    ''' the base check. Every other property is refused unless PostByMethod contains ProductGroup.
    ''' Example: with ProductGroup posting on but no manufacturing licence, SalesControl goes on to
    ''' the base check while OverheadControl returns False.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        If Not propertyName.Equals(_CodeProperty.Name) AndAlso _
            Not propertyName.Equals(_DescriptionProperty.Name) AndAlso _
            Not propertyName.Equals(_IsActiveProperty.Name) AndAlso _
            Not Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) Then
            Return False

        Else
            ' The four labour and overhead accounts also need the manufacturing module licence, so
            ' without it they stay read-only even when posting by product group.
            If (propertyName.Equals(_LabourAccrualControlProperty.Name) OrElse _
               propertyName.Equals(_LabourControlProperty.Name) OrElse _
               propertyName.Equals(_OverheadAccrualControlProperty.Name) OrElse _
               propertyName.Equals(_OverheadControlProperty.Name)) Then
                If (Not Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) OrElse _
                    Not LicenseRights.ModuleRights.HasManufacturing) Then
                    Return False
                End If
            End If
            ' Anything that passes the gates above still answers to the base class's own
            ' authorization rules.
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

#End Region

#Region " Validation Rules "


    ''' <summary>
    ''' Registers rules at two priorities: 0 for presence checks on posting accounts, and 5 for the
    ''' duplicate-code, account-type and changed-account checks. One property can carry several
    ''' rules. For example, SalesControl gets PostingAccountRequired at 0, then
    ''' ProfitAndLossAccountRequired and CheckOriginalAccount at 5.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        ' Keeps whatever rules the base class registers before adding the product-group ones.
        MyBase.AddBusinessRules()

        ' Duplicate check for Code. It passes the table [ic].[ProductGroup], the Code column and
        ' the ProductGroupId key column to NoDuplicatesAllowed.
        ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, _
            New NoDuplicatesAllowedArgs(_CodeProperty, "[ic].[ProductGroup]", "Code", "ProductGroupId", Nothing), 5)

        ' Only these four core accounts can be required. The rule itself decides, per save,
        ' whether the requirement applies.
        ValidationRules.AddRule(Of ProductGroup)(AddressOf PostingAccountRequired, _SalesControlProperty, 0)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf PostingAccountRequired, _PurchasesControlProperty, 0)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf PostingAccountRequired, _ClosingInventoryControlProperty, 0)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf PostingAccountRequired, _InventoryControlProperty, 0)

        ' The manufacturing variant accepts 0, so labour and overhead accounts are optional but
        ' are validated once set.
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufacturePostingAccountRequired, _LabourControlProperty, 0)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufacturePostingAccountRequired, _LabourAccrualControlProperty, 0)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufacturePostingAccountRequired, _OverheadControlProperty, 0)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufacturePostingAccountRequired, _OverheadAccrualControlProperty, 0)


        ' The sales, purchases and closing-inventory accounts are checked as profit-and-loss
        ' accounts through ProfitAndLossAccountWarning.
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ProfitAndLossAccountRequired, _SalesControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ProfitAndLossAccountRequired, _PurchasesControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ProfitAndLossAccountRequired, _ClosingInventoryControlProperty, 5)
        ' The inventory account and the sales and purchases accrual accounts are checked through
        ' BalanceSheetAccountWarning instead.
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ProfitAndLossAccountIsNotAllowed, _InventoryControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ProfitAndLossAccountIsNotAllowed, _SalesAccrualControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ProfitAndLossAccountIsNotAllowed, _PurchasesAccrualControlProperty, 5)


        ' Same profit-and-loss check for labour and overhead, but it only applies when
        ' manufacturing is licensed.
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufactureProfitAndLossAccountRequired, _LabourControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufactureProfitAndLossAccountRequired, _LabourAccrualControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufactureProfitAndLossAccountRequired, _OverheadControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf ManufactureProfitAndLossAccountRequired, _OverheadAccrualControlProperty, 5)

        ' Every account that has a posting or account-type rule also gets the changed-account
        ' warning. The six cost accounts and the job and service accruals do not.
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _SalesControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _PurchasesControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _ClosingInventoryControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _InventoryControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _SalesAccrualControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _PurchasesAccrualControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _LabourControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _LabourAccrualControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _OverheadControlProperty, 5)
        ValidationRules.AddRule(Of ProductGroup)(AddressOf CheckOriginalAccount, _OverheadAccrualControlProperty, 5)

    End Sub

    ''' <summary>
    ''' Warns when an account on an already-saved group differs from the value stored in
    ''' [ic].[ProductGroup]. It passes for new objects and whenever RuleState is anything but
    ''' NoChange. Otherwise it maps the property to its column, passes if any product in the group
    ''' posts by Location, then reads the stored column and passes only if it equals the current
    ''' value. Example: stored SalesAccountId 120 and SalesControl now 135 makes the rule fail as a
    ''' warning.
    ''' </summary>
    Private Shared Function CheckOriginalAccount(ByVal target As ProductGroup, _
                            ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.NoChange OrElse target.IsNew Then
            Return True
        End If
        ' Severity and text are set before any test, so a False return at the end shows as a
        ' warning rather than an error.
        e.Severity = Csla.Validation.RuleSeverity.Warning
        e.Description = "This account has been changed.  Adjustment postings will be required"

        ' Parameters for the final column read, kept apart from productSqlParams used in the
        ' Location query.
        Dim sqlParams As New Dictionary(Of String, Object)
        sqlParams.Add("@ProductGroupId", target.Id)

        Dim fieldName As String = String.Empty
        Dim value As Integer

        ' Maps the property being checked to its column in [ic].[ProductGroup] and captures the
        ' current value. The column name is placed into the SQL text, so it comes from this fixed
        ' list.
        Select Case e.PropertyName
            Case _SalesControlProperty.Name
                fieldName = "SalesAccountId"
                value = target.SalesControl
            Case _PurchasesControlProperty.Name
                fieldName = "PurchasesAccountId"
                value = target.PurchasesControl
            Case _ClosingInventoryControlProperty.Name
                fieldName = "ClosingInventoryAccountId"
                value = target.ClosingInventoryControl
            Case _InventoryControlProperty.Name
                fieldName = "InventoryAccountId"
                value = target.InventoryControl
            Case _SalesAccrualControlProperty.Name
                fieldName = "SalesAccrualAccountId"
                value = target.SalesAccrualControl
            Case _PurchasesAccrualControlProperty.Name
                fieldName = "PurchasesAccrualAccountId"
                value = target.PurchasesAccrualControl
            Case _LabourAccrualControlProperty.Name
                fieldName = "LabourAccrualAccountId"
                value = target.LabourAccrualControl
            Case _LabourControlProperty.Name
                fieldName = "LabourAccountId"
                value = target.LabourControl
            Case _OverheadAccrualControlProperty.Name
                fieldName = "OverheadAccrualAccountId"
                value = target.OverheadAccrualControl
            Case _OverheadControlProperty.Name
                fieldName = "OverheadAccountId"
                value = target.OverheadControl
        End Select
        ' now see if product is specific
        Dim productCount As String = String.Format("SELECT NULL FROM {0} WHERE {1} = @ProductGroupId AND {2} = @PostingMethodId", _
                                                    "[ic].[Product]", _
                                                    "ProductGroupId", _
                                                    "InventoryPostByMethodId")
        ' The Location enum value is converted to Int32 for the @PostingMethodId parameter.
        Dim productSqlParams As New Dictionary(Of String, Object)
        productSqlParams.Add("@ProductGroupId", target.Id)
        productSqlParams.Add("@PostingMethodId", Convert.ToInt32(InventoryPostByMethod.Location))

        ' If any product in the group posts by location, the group account is not used for it and
        ' no warning is raised. This query does not filter on IsActive.
        If Data.ScalarCommand.RecordExists(productCount, productSqlParams) Then
            ' product is specific.  no need to warn or worry about adjustments
            Return True
        End If

        ' Reads only the mapped column for this group. A result equal to the in-memory value means
        ' the account is unchanged and the rule passes.
        Dim selectedAccountInDb As String = _
            String.Format("SELECT {0} FROM {1} WHERE {2} = @ProductGroupId", _
                              fieldName, _
                              "[ic].[ProductGroup]", _
                              "ProductGroupId")
        Return Data.ScalarCommand.Execute(Of Integer)(selectedAccountInDb, sqlParams) = value

    End Function

    ''' <summary>
    ''' Decides whether a core posting account is needed and, if so, validates it. It is needed only
    ''' when PostByMethod contains ProductGroup and either the group is new or at least one active
    ''' Product or StructuredProduct in it posts by ProductGroup; otherwise the rule passes at once.
    ''' Example: an existing group whose active products all post by Location skips the check.
    ''' </summary>
    Private Shared Function PostingAccountRequired(ByVal target As ProductGroup, _
                                                   ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' AndAlso binds tighter than OrElse, so a new group with ProductGroup posting
        ' short-circuits and neither query runs. Otherwise the [ic].[Product] query runs first and
        ' [ic].[StructuredProduct] only if it finds nothing. Both filter on ProductGroupId,
        ' posting method ProductGroup and IsActive = 1.
        If Not (target.IsNew AndAlso target.Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) OrElse _
           (target.Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) AndAlso _
               (Data.ScalarCommand.RecordExists( _
                    String.Format("SELECT NULL " & vbCrLf & _
                                  "                                       FROM {0} " & vbCrLf & _
                                  "                                      WHERE {1} = @ProductGroupId " & vbCrLf & _
                                  "                                        AND {2} = @InventoryPostByMethodId" & vbCrLf & _
                                  "                                        AND {3} = @IsActive", _
                                  "[ic].[Product]", "ProductGroupId", "InventoryPostByMethodId", "IsActive"), _
                    New Dictionary(Of String, Object)() From {{"@ProductGroupId", target.Id}, _
                                                              {"@InventoryPostByMethodId", InventoryPostByMethod.ProductGroup}, _
                                                              {"@IsActive", 1}}) OrElse _
                Data.ScalarCommand.RecordExists(String.Format("SELECT NULL " & vbCrLf & _
                                                     "                                       FROM {0} " & vbCrLf & _
                                                     "                                      WHERE {1} = @ProductGroupId " & vbCrLf & _
                                                     "                                        AND {2} = @InventoryPostByMethodId" & vbCrLf & _
                                                     "                                        AND {3} = @IsActive", _
                                                     "[ic].[StructuredProduct]", "ProductGroupId", "InventoryPostByMethodId", "IsActive"), _
                                       New Dictionary(Of String, Object)() From {{"@ProductGroupId", target.Id}, _
                                                                                 {"@InventoryPostByMethodId", InventoryPostByMethod.ProductGroup}, _
                                                                                 {"@IsActive", 1}})))) Then
            Return True
        End If

        ' Reads the property named by the rule through CallByName, so one method serves all four
        ' accounts. A value of 0 is reported as an error.
        If Convert.ToInt32(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing)) = 0 Then
            e.Severity = Csla.Validation.RuleSeverity.Error
            e.Description = "Account is required"
            Return False
        End If

        ' A non-zero id goes to the shared ValidGeneralLedgerAccount rule, which must also find
        ' the account allowing automatic postings. Its description and severity are copied back
        ' onto e so the caller sees that rule's outcome.
        Dim args As New ValidGeneralLedgerAccountArgs(e.PropertyName) With {.RequireAllowAutomaticPostings = True}
        Dim result As Boolean = ValidGeneralLedgerAccount(target, args)
        e.Description = args.Description
        e.Severity = args.Severity
        Return result
    End Function

    ''' <summary>
    ''' Like PostingAccountRequired but for labour and overhead. It applies only when posting by
    ''' ProductGroup with manufacturing licensed, and 0 passes, so only a chosen account is checked
    ''' against the ledger.
    ''' </summary>
    Private Shared Function ManufacturePostingAccountRequired(ByVal target As ProductGroup, _
                                                   ByVal e As Csla.Validation.RuleArgs) As Boolean

        If Not (target.Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) AndAlso _
            LicenseRights.ModuleRights.HasManufacturing) Then Return True

        If Convert.ToInt32(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing)) = 0 Then Return True

        Dim args As New ValidGeneralLedgerAccountArgs(e.PropertyName) With {.RequireAllowAutomaticPostings = True}
        Dim result As Boolean = ValidGeneralLedgerAccount(target, args)
        e.Description = args.Description
        e.Severity = args.Severity
        Return result

    End Function

    ''' <summary>
    ''' Runs the profit-and-loss check only under ProductGroup posting plus the manufacturing
    ''' licence. When either is missing the rule passes.
    ''' </summary>
    Private Shared Function ManufactureProfitAndLossAccountRequired(ByVal target As ProductGroup, _
                                                                    ByVal e As Csla.Validation.RuleArgs) As Boolean

        If Not (target.Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) AndAlso _
            LicenseRights.ModuleRights.HasManufacturing) Then Return True

        Return ProfitAndLossAccountWarning(target, e)

    End Function

    ''' <summary>
    ''' Passes unless PostByMethod contains ProductGroup, then defers to
    ''' ProfitAndLossAccountWarning.
    ''' </summary>
    Private Shared Function ProfitAndLossAccountRequired(ByVal target As ProductGroup, _
                                                         ByVal e As Csla.Validation.RuleArgs) As Boolean

        If Not target.Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) Then Return True

        Return ProfitAndLossAccountWarning(target, e)

    End Function

    ''' <summary>
    ''' Counterpart of ProfitAndLossAccountRequired using BalanceSheetAccountWarning, applied to the
    ''' inventory and accrual accounts.
    ''' </summary>
    Private Shared Function ProfitAndLossAccountIsNotAllowed(ByVal target As ProductGroup, _
                                                             ByVal e As Csla.Validation.RuleArgs) As Boolean

        If Not target.Defaults.IC.PostByMethod.Contains(InventoryPostByMethod.ProductGroup) Then Return True

        Return BalanceSheetAccountWarning(target, e)

    End Function

#End Region

#Region " Construction "

    ''' <summary>
    ''' Prevents direct construction
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Gets a <see cref="ProductGroup"/> object using the supplied <see cref="Code"/>
    ''' </summary>
    ''' <param name="code">The code of the <see cref="ProductGroup"/></param>
    ''' <returns>A <see cref="ProductGroup"/> object.</returns>
    Public Shared Overloads Function GetObject(ByVal code As String) As ProductGroup

        ' Reads the id as a nullable Int32. When it has no value, DoesNotExistException is thrown;
        ' otherwise the Id overload of GetObject loads the full object.
        Dim id As Int32? = Data.ScalarCommand.Execute(Of Int32?) _
                (String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                               "                                                    WHERE {2} = @Code", _
                               "ProductGroupId", "[ic].[ProductGroup]", "Code"), _
                               "@Code", code)

        If Not id.HasValue Then Throw New DoesNotExistException(GetType(ProductGroup))
        Return GetObject(id.Value)

    End Function

    ''' <summary>
    ''' Called by the CSLA framework to create a new object
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

        ' Id comes from GetNextId and IsActive starts True; both are loaded before the base
        ' DataPortal_Create runs.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_IsActiveProperty, True)

        MyBase.DataPortal_Create()

    End Sub

#End Region

#Region " Data Access "

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", _
        "CA1811:AvoidUncalledPrivateCode", Justification:="Used by CSLA Framework")> _
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductGroup, Int32))

        ' Loads one group by id over the Platform connection. A missing row throws
        ' DoesNotExistException.
        Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductGroupId", _
                                                "[ic].[ProductGroup]", _
                                                "ProductGroupId")
                cmd.Parameters.AddWithValue("@ProductGroupId", criteria.Value)

                Using dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    If dr.Read() Then
                        With dr
                            ' Several columns differ from the property names, e.g.
                            ' CostOfSaleAccountId fills SalesClosingInventoryControl. The audit
                            ' columns fill the created and modified fields directly.
                            LoadProperty(_IdProperty, .GetInteger("ProductGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_SalesControlProperty, .GetInteger("SalesAccountId"))
                            LoadProperty(_PurchasesControlProperty, .GetInteger("PurchasesAccountId"))
                            LoadProperty(_ClosingInventoryControlProperty, .GetInteger("ClosingInventoryAccountId"))
                            LoadProperty(_PurchasesClosingInventoryControlProperty, .GetInteger("CostOfPurchaseAccountId"))
                            LoadProperty(_SalesClosingInventoryControlProperty, .GetInteger("CostOfSaleAccountId"))
                            LoadProperty(_ManufacturingClosingInventoryControlProperty, .GetInteger("CostOfManufacturingAccountId"))
                            LoadProperty(_JobClosingInventoryControlProperty, .GetInteger("CostOfJobAccountId"))
                            LoadProperty(_ServiceClosingInventoryControlProperty, .GetInteger("CostOfServiceAccountId"))
                            LoadProperty(_VarianceClosingInventoryControlProperty, .GetInteger("CostOfInventoryAccountId"))
                            LoadProperty(_InventoryControlProperty, .GetInteger("InventoryAccountId"))
                            LoadProperty(_SalesAccrualControlProperty, .GetInteger("SalesAccrualAccountId"))
                            LoadProperty(_PurchasesAccrualControlProperty, .GetInteger("PurchasesAccrualAccountId"))
                            LoadProperty(_JobAccrualControlProperty, .GetInteger("JobAccrualAccountId"))
                            LoadProperty(_ServiceAccrualControlProperty, .GetInteger("ServiceAccrualAccountId"))

                            LoadProperty(_LabourControlProperty, .GetInteger("LabourAccountId"))
                            LoadProperty(_LabourAccrualControlProperty, .GetInteger("LabourAccrualAccountId"))
                            LoadProperty(_OverheadControlProperty, .GetInteger("OverheadAccountId"))
                            LoadProperty(_OverheadAccrualControlProperty, .GetInteger("OverheadAccrualAccountId"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    Else
                        Throw New DoesNotExistException(GetType(ProductGroup))
                    End If
                End Using
            End Using

            ' After loading, the ten account properties that carry rules are re-checked so errors
            ' and warnings show at once on a fetched object. This runs while the connection
            ' manager is still open, and several of these rules query the database.
            ValidationRules.CheckRules(_SalesControlProperty.Name)
            ValidationRules.CheckRules(_PurchasesControlProperty.Name)
            ValidationRules.CheckRules(_ClosingInventoryControlProperty.Name)
            ValidationRules.CheckRules(_InventoryControlProperty.Name)
            ValidationRules.CheckRules(_SalesAccrualControlProperty.Name)
            ValidationRules.CheckRules(_PurchasesAccrualControlProperty.Name)
            ValidationRules.CheckRules(_LabourControlProperty.Name)
            ValidationRules.CheckRules(_LabourAccrualControlProperty.Name)
            ValidationRules.CheckRules(_OverheadControlProperty.Name)
            ValidationRules.CheckRules(_OverheadAccrualControlProperty.Name)

        End Using

    End Sub

    ''' <summary>
    ''' Insert and update both call DoInsertUpdate, since the merge stored procedure handles both
    ''' cases. Each runs in a TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", _
    "CA1811:AvoidUncalledPrivateCode", Justification:="Used by CSLA Framework")> _
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", _
    "CA1811:AvoidUncalledPrivateCode", Justification:="Used by CSLA Framework")> _
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Writes the Delete application-log entry and then calls [ic].[deleteProductGroup], both
    ''' inside the TransactionScope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", _
    "CA1811:AvoidUncalledPrivateCode", Justification:="Used by CSLA Framework")> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of ProductGroup, Int32))

        Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[deleteProductGroup]"
                cmd.Parameters.AddWithValue("@ProductGroupId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Saves all fields through [ic].[mergeProductGroup]. Id and LastModifiedOn are InputOutput
    ''' parameters whose returned values are loaded back, so a new object gets its stored id. IsNew
    ''' is still true during an insert here, so the creation fields copy the modified fields and the
    ''' log entry is Insert. The data portal marks the object old only after this method returns.
    ''' </summary>
    Private Sub DoInsertUpdate()

        Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

            ' An existing group being made inactive is checked by
            ' InactiveDeleteRule.CanMakeRecordInactive before anything is written.
            If Not IsNew AndAlso Not IsActive Then
                Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(ProductGroup), Id, True)
            End If

            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[mergeProductGroup]"

                Dim pId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ProductGroupId", Id)
                pId.Direction = ParameterDirection.InputOutput
                ' Now is only the value sent in. The value read back after execution is the one
                ' kept.
                Dim pLastChanged As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                pLastChanged.Direction = ParameterDirection.InputOutput

                cmd.Parameters.AddWithValue("@Code", Code)
                cmd.Parameters.AddWithValue("@Description", Description)
                cmd.Parameters.AddWithValue("@IsActive", IsActive)

                cmd.Parameters.AddWithValue("@SalesAccountId", SalesControl)
                cmd.Parameters.AddWithValue("@PurchasesAccountId", PurchasesControl)
                cmd.Parameters.AddWithValue("@ClosingInventoryAccountId", ClosingInventoryControl)

                cmd.Parameters.AddWithValue("@CostOfSaleAccountId", SalesClosingInventoryControl)
                cmd.Parameters.AddWithValue("@CostOfPurchaseAccountId", PurchasesClosingInventoryControl)
                cmd.Parameters.AddWithValue("@CostOfManufacturingAccountId", ManufacturingClosingInventoryControl)
                cmd.Parameters.AddWithValue("@CostOfJobAccountId", JobClosingInventoryControl)
                cmd.Parameters.AddWithValue("@CostOfServiceAccountId", ServiceClosingInventoryControl)
                cmd.Parameters.AddWithValue("@CostOfInventoryAccountId", VarianceClosingInventoryControl)
                cmd.Parameters.AddWithValue("@InventoryAccountId", InventoryControl)
                cmd.Parameters.AddWithValue("@SalesAccrualAccountId", SalesAccrualControl)
                cmd.Parameters.AddWithValue("@PurchasesAccrualAccountId", PurchasesAccrualControl)
                cmd.Parameters.AddWithValue("@JobAccrualAccountId", JobAccrualControl)
                cmd.Parameters.AddWithValue("@ServiceAccrualAccountId", ServiceAccrualControl)
                cmd.Parameters.AddWithValue("@LabourAccountId", LabourControl)
                cmd.Parameters.AddWithValue("@LabourAccrualAccountId", LabourAccrualControl)
                cmd.Parameters.AddWithValue("@OverheadAccountId", OverheadControl)
                cmd.Parameters.AddWithValue("@OverheadAccrualAccountId", OverheadAccrualControl)

                ' The current principal's user name is written as the modifier and reused below
                ' for the in-memory audit fields.
                cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                ' Fixed application key passed with every merge.
                cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                cmd.ExecuteNonQuery()

                ' DirectCast expects the procedure to return non-null values for both output
                ' parameters.
                LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                _LastModifiedDateTime = DirectCast(pLastChanged.Value, DateTime)
                _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName

                If IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

            End Using
        End Using

    End Sub

#End Region

#Region " Ilockableobject "
    ''' <summary>
    ''' Explicit private implementations expose Description and Id through ILockableObject without
    ''' adding public members.
    ''' </summary>
    Private ReadOnly Property LDescription() As String Implements ILockableObject.Description
        Get
            Return Me.Description
        End Get
    End Property

    Private ReadOnly Property LId() As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property
#End Region

End Class
End Namespace
