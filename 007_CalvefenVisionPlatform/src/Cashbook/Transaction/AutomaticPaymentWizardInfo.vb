' Represents one outstanding supplier transaction row in an automatic payment wizard, as a child
' business object built from a data reader row. Validation rules keep Include, Amount and
' BlockInvoicePayment consistent with each other when the user edits one of them. They also check
' the amount against Outstanding, and deselect rows whose supplier is inactive or foreign or whose
' included rows net below zero. On save, only a changed block flag on a purchase invoice is
' written back, through a stored procedure.
Imports System.Transactions
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports System.Linq
Imports System.Data.SqlClient

Namespace Cashbook.Transaction

''' <summary>
''' The parent must be an AutomaticPaymentWizardInfoList, because ValidAmountForSupplier casts
''' Parent to that type to total rows for each supplier.
''' </summary>
<Serializable()> _
Public Class AutomaticPaymentWizardInfo
    Inherits CalvefenBusinessBase(Of AutomaticPaymentWizardInfo)

#Region " Properties "

  ''' <summary>
  ''' Id is loaded from the SupplierId column, so every row for the same supplier shares one Id.
  ''' </summary>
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

  Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
  Public ReadOnly Property Name() As String
    Get
      Return GetProperty(_NameProperty)
    End Get
  End Property

  ''' <summary>
  ''' Loaded from the Reference column, while Reference below is loaded from ExternalReference.
  ''' </summary>
  Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
  Public ReadOnly Property TransactionNumber() As String
    Get
      Return GetProperty(_TransactionNumberProperty)
    End Get
  End Property

  Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
  Public ReadOnly Property Reference() As String
    Get
      Return GetProperty(_ReferenceProperty)
    End Get
  End Property

  ''' <summary>
  ''' The sign of Outstanding decides which sign Amount may take in ValidAmount.
  ''' </summary>
  Private Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)
  Public ReadOnly Property Outstanding() As Decimal
    Get
      Return GetProperty(_OutstandingProperty)
    End Get
  End Property

  Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
  Public Property Amount() As Decimal
    Get
      Return GetProperty(_AmountProperty)
    End Get
    Set(ByVal value As Decimal)
      SetProperty(_AmountProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
    End Set
  End Property

  Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
  Public Property Include As Boolean
    Get
      Return GetProperty(_IncludeProperty)
    End Get
    Set(value As Boolean)
      SetProperty(_IncludeProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
    End Set
  End Property

  Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)
  Public ReadOnly Property Group() As Integer
    Get
      Return GetProperty(_GroupProperty)
    End Get
  End Property

  Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
  Public ReadOnly Property SortCode() As Integer
    Get
      Return GetProperty(_SortCodeProperty)
    End Get
  End Property

  Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
  Public ReadOnly Property DiscountPercentage() As Decimal
    Get
      Return GetProperty(_DiscountPercentageProperty)
    End Get
  End Property

  Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
  Public ReadOnly Property TransactionId() As Integer
    Get
      Return GetProperty(_TransactionIdProperty)
    End Get
  End Property


  ''' <summary>
  ''' Sent as the purchase invoice id when the block status is saved.
  ''' </summary>
  Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
  Public ReadOnly Property SourceId() As Integer
    Get
      Return GetProperty(_SourceIdProperty)
    End Get
  End Property

  Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
  Public ReadOnly Property TransactionType() As TransactionType
    Get
      Return GetProperty(_TransactionTypeProperty)
    End Get
  End Property

  Private Shared ReadOnly _SupplierDetailProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(Function(c) c.SupplierDetail)
  Public ReadOnly Property SupplierDetail() As SupplierDetailInfo
    Get
      Return GetProperty(_SupplierDetailProperty)
    End Get
  End Property

  Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
  Public ReadOnly Property TransactionDate() As Date
    Get
      Return GetProperty(_TransactionDateProperty)
    End Get
  End Property

  Private Shared ReadOnly _BlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayment)
  Public Property BlockInvoicePayment As Boolean
    Get
      Return GetProperty(_BlockInvoicePaymentProperty)
    End Get
    Set(value As Boolean)
      SetProperty(_BlockInvoicePaymentProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
    End Set
  End Property

  ''' <summary>
  ''' Snapshot of the block flag at load time; it is never set afterwards, so it is used both to
  ''' detect a change on save and to restore the block when a row is deselected.
  ''' </summary>
  Private Shared ReadOnly _OriginalBlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OriginalBlockInvoicePayment)
  Public ReadOnly Property OriginalBlockInvoicePayment As Boolean
    Get
      Return GetProperty(_OriginalBlockInvoicePaymentProperty)
    End Get
  End Property

#End Region

#Region "Business Rules"

  ''' <summary>
  ''' Guards only BlockInvoicePayment, Amount and Include. An originally blocked row is read-only
  ''' without unblock permission. On a row that was not blocked, the block flag cannot be set, so
  ''' the wizard can only unblock. Rows for inactive or non-base-currency suppliers are read-only.
  ''' Because the setters use SuppressException, a denied write is silently dropped.
  ''' </summary>
  Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
    If propertyName.Equals(_BlockInvoicePaymentProperty.Name) OrElse propertyName.Equals(_AmountProperty.Name) OrElse propertyName.Equals(_IncludeProperty.Name) Then
      If OriginalBlockInvoicePayment AndAlso Not PurchaseTransactionExtendedSecurity.CanUnblockInvoicePayment Then
        Return False

      ElseIf Not OriginalBlockInvoicePayment AndAlso propertyName.Equals(_BlockInvoicePaymentProperty.Name) Then
        Return False

      ElseIf Not SupplierDetail.Active OrElse Not SupplierDetail.Group.Currency.IsBaseCurrency Then
        Return False
      End If
    End If
    Return MyBase.CanWriteProperty(propertyName)
  End Function

  ''' <summary>
  ''' The dependency means a change to Include also reruns the three Amount rules.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()
    ValidationRules.AddRule(Of AutomaticPaymentWizardInfo)(AddressOf ValidAmount, _AmountProperty)
    ValidationRules.AddRule(Of AutomaticPaymentWizardInfo)(AddressOf ValidSupplier, _CodeProperty)
    ValidationRules.AddRule(Of AutomaticPaymentWizardInfo)(AddressOf IncludeValueChanged, _IncludeProperty)
    ValidationRules.AddRule(Of AutomaticPaymentWizardInfo)(AddressOf AmountValueChanged, _AmountProperty)
    ValidationRules.AddRule(Of AutomaticPaymentWizardInfo)(AddressOf ValidAmountForSupplier, _AmountProperty)
    ValidationRules.AddRule(Of AutomaticPaymentWizardInfo)(AddressOf BlockStatusChanged, _BlockInvoicePaymentProperty)
    ValidationRules.AddDependentProperty(_IncludeProperty, _AmountProperty)

  End Sub

  ''' <summary>
  ''' Blocking clears Include and zeroes Amount; unblocking includes the row at its full
  ''' Outstanding. LoadProperty bypasses rules and authorization, so these writes do not trigger
  ''' further rules.
  ''' </summary>
  Private Shared Function BlockStatusChanged(ByVal target As AutomaticPaymentWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If target.RuleState = ValidationRuleState.PropertyChanged Then
      If target.BlockInvoicePayment Then
        target.LoadProperty(_IncludeProperty, False)
        target.LoadProperty(_AmountProperty, 0D)
      Else
        target.LoadProperty(_IncludeProperty, True)
        target.LoadProperty(_AmountProperty, target.Outstanding)
      End If
    End If
    Return True
  End Function


  ''' <summary>
  ''' Sums Amount over included rows in the parent list with this supplier's Id. If the net is below
  ''' zero, every included row of that supplier is deselected and an Information result is returned.
  ''' For example, an invoice of 100 and a credit of -150 sum to -50, so both rows drop to Include
  ''' False and Amount 0. A net of exactly 0 passes.
  ''' </summary>
  Private Shared Function ValidAmountForSupplier(ByVal target As AutomaticPaymentWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState = ValidationRuleState.PropertyChanged Then
            If DirectCast(target.Parent, AutomaticPaymentWizardInfoList).Sum(Function(obj1) If(obj1.Id = target.Id AndAlso obj1.Include, obj1.Amount, 0D)) < 0D Then
                e.Description = "Supplier payments total per supplier must be a credit total of > 0"
                Dim list = DirectCast(target.Parent, AutomaticPaymentWizardInfoList)
                Dim selected = (From obj As AutomaticPaymentWizardInfo In list Where obj.Include = True AndAlso obj.Id = target.Id).ToList
                selected.ForEach(Sub(obj As AutomaticPaymentWizardInfo)
                                     SetIncludeStatus(obj)
                                 End Sub)
                e.Severity = Csla.Validation.RuleSeverity.Information
                Return False
            End If
        End If
        Return True
    End Function

  ''' <summary>
  ''' Uses LoadProperty so that deselecting sibling rows does not fire their own rules.
  ''' </summary>
  Private Shared Sub SetIncludeStatus(obj As AutomaticPaymentWizardInfo)
    obj.LoadProperty(_IncludeProperty, False)
    obj.LoadProperty(_AmountProperty, 0D)
  End Sub


  ''' <summary>
  ''' Example: Outstanding 100 with Amount 120 fails the size check. Outstanding -50 with Amount 20
  ''' fails the sign check. With Outstanding 0, any nonzero Amount fails the first check.
  ''' </summary>
  Private Shared Function ValidAmount(ByVal target As AutomaticPaymentWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If Math.Abs(target.Amount) > Math.Abs(target.Outstanding) Then
      e.Description = "Amount must not be greater than the outstanding amount"
      Return False
    End If
    If (target.Outstanding <= 0D AndAlso target.Amount > 0D) OrElse _
       (target.Outstanding >= 0D AndAlso target.Amount < 0D) Then
      e.Description = "This is an invalid amount based on the outstanding amount"
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Runs against Code and is the only place SupplierDetail is loaded, so CanWriteProperty depends
  ''' on this rule having run, which the fetch-time CheckRules ensures.
  ''' </summary>
  Private Shared Function ValidSupplier(ByVal target As AutomaticPaymentWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
    target.LoadProperty(_SupplierDetailProperty, SupplierDetailInfo.GetObject(target.Id))

    If Not target.SupplierDetail.Active Then
      e.Severity = Csla.Validation.RuleSeverity.Warning
      e.Description = "Supplier must be active"
      target.LoadProperty(_IncludeProperty, False)
      target.LoadProperty(_AmountProperty, 0D)
      Return False

    ElseIf target.SupplierDetail.Group.Currency.Code <> UserDefaultManager.GetManager.CM.Currency.Code Then
      e.Severity = Csla.Validation.RuleSeverity.Warning
      e.Description = "Foreign suppliers cannot be selected"
      target.LoadProperty(_IncludeProperty, False)
      target.LoadProperty(_AmountProperty, 0D)
      Return False
    End If
    Return True
  End Function


  ''' <summary>
  ''' Ticking Include pays the full Outstanding and clears the block. Unticking zeroes Amount and
  ''' puts back the block only if the row was blocked when loaded.
  ''' </summary>
  Private Shared Function IncludeValueChanged(ByVal target As AutomaticPaymentWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If target.RuleState = ValidationRuleState.PropertyChanged Then
      If target.Include Then
        target.LoadProperty(_AmountProperty, target.Outstanding)
        target.LoadProperty(_BlockInvoicePaymentProperty, False)
      Else
        target.LoadProperty(_AmountProperty, 0D)
        If target.OriginalBlockInvoicePayment Then target.LoadProperty(_BlockInvoicePaymentProperty, True)
      End If
    End If
    Return True
  End Function

  ''' <summary>
  ''' Any nonzero Amount ticks Include and clears the block. Zero unticks the row and restores the
  ''' original block, mirroring IncludeValueChanged.
  ''' </summary>
  Private Shared Function AmountValueChanged(ByVal target As AutomaticPaymentWizardInfo, ByVal e As Csla.Validation.RuleArgs) As Boolean
    If target.RuleState = ValidationRuleState.PropertyChanged Then
      If target.Amount <> 0D Then
        target.LoadProperty(_IncludeProperty, True)
        target.LoadProperty(_BlockInvoicePaymentProperty, False)
      Else
        target.LoadProperty(_IncludeProperty, False)
        If target.OriginalBlockInvoicePayment Then target.LoadProperty(_BlockInvoicePaymentProperty, True)
      End If
    End If
    Return True
  End Function

#End Region

#Region "Factory Methods"

  ''' <summary>
  ''' Private, so instances are created only through the data portal.
  ''' </summary>
  Private Sub New()
    'constructor required by system
  End Sub

    ''' <summary>
    ''' CreateChild routes to Child_Create with the reader, which must already be positioned on the
    ''' row to load.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As AutomaticPaymentWizardInfo
        Return DataPortal.CreateChild(Of AutomaticPaymentWizardInfo)(edr)
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Loads one row from the reader's current record and then runs the rules in fetch state.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("SupplierId"))
            LoadProperty(_CodeProperty, .GetString("Code"))
            LoadProperty(_NameProperty, .GetString("Name"))
            LoadProperty(_GroupProperty, .GetInteger("GroupId"))
            LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
            LoadProperty(_DiscountPercentageProperty, .GetDecimal("PromptPaymentDiscount"))
            LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
            LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
            LoadProperty(_OutstandingProperty, .GetDecimal("Outstanding"))
            LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
            LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
            ' The same column feeds both the current and original block flags, so they start
            ' equal.
            LoadProperty(_BlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))
            LoadProperty(_OriginalBlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))

            ' Blocked rows start excluded at zero; unblocked rows start included at the row's
            ' Amount column value rather than at Outstanding.
            If BlockInvoicePayment Then
                LoadProperty(_IncludeProperty, False)
                LoadProperty(_AmountProperty, 0D)
            Else
                LoadProperty(_IncludeProperty, True)
                LoadProperty(_AmountProperty, .GetDecimal("Amount"))
            End If
        End With
        ' In fetch state the rules that act only on PropertyChanged leave the loaded values alone.
        ' ValidSupplier and ValidAmount do not test the state, so they still load SupplierDetail
        ' and can deselect inactive or foreign suppliers.
        CheckRules(ValidationRuleState.OnFetch)
    End Sub

    ''' <summary>
    ''' Insert and update share one path.
    ''' </summary>
    Private Overloads Sub Child_Insert()
        DoInsertUpdate()
    End Sub

    Private Overloads Sub Child_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Writes only when the row is a purchase invoice and its block flag differs from the loaded
    ''' value. Include and Amount are not persisted by this object.
    ''' </summary>
    Private Sub DoInsertUpdate()
        If TransactionType = TransactionType.PurchaseInvoice AndAlso
         BlockInvoicePayment <> OriginalBlockInvoicePayment Then

            ' The Using blocks dispose the command and the company connection manager even if the
            ' call fails.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseInvoiceBlockedStatus]"
                    cmd.Parameters.AddWithValue("@PurchaseInvoiceId", SourceId)
                    cmd.Parameters.AddWithValue("@BlockInvoicePayment", BlockInvoicePayment)
                    ' Records the current principal's user name as the modifier.
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    ' The direction is InputOutput, so the procedure can pass a value back through
                    ' this parameter.
                    cmd.Parameters.AddWithValue("@LastModifiedOn", Date.Now).Direction = ParameterDirection.InputOutput
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Sub

#End Region

End Class

End Namespace
