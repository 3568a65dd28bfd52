' Builds a one-off bank deposit that gathers cashbook lines for a chosen bank account, cut-off
' date and user filter, and saves them as a single deposit. Creation stamps the system date and a
' default user filter. After that, validation rules rebuild the Lines list whenever the bank, date
' or user filter changes. The object can be saved only when at least one line is marked Include.
' Saving inserts the header through a stored procedure inside one transaction, then saves the
' child lines. Fetch, update and delete all throw, so the object lives only from create to insert.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Reporting

Namespace Cashbook.Transaction

    <Serializable()>
    Public Class BankDeposit
        Inherits CalvefenGeneralBusinessBase(Of BankDeposit)
        Implements ILockableObject


#Region " Properties "

        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _BankIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BankId)
        ''' <summary>
        ''' Id of the bank account which the cashbook entries are to be transferred to
        ''' </summary>
        <Validation.Required()>
        Public Property BankId As Integer
            Get
                Return GetProperty(Of Integer)(_BankIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(Of Integer)(_BankIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _InclusiveTransactionDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.InclusiveTransactionDate)
        ''' <summary>
        ''' The lower bound of transactions that will be included in the bank transfer
        ''' </summary>
        <Validation.Required()>
        Public Property InclusiveTransactionDate As Date
            Get
                Return GetProperty(Of Date)(_InclusiveTransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(Of Date)(_InclusiveTransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BankDetailProperty As Csla.PropertyInfo(Of GeneralLedger.BankAccountDetailInfo) = RegisterProperty(Of GeneralLedger.BankAccountDetailInfo)(Function(c) c.BankDetail)
        ''' <summary>
        ''' Loaded lazily on first read using the BankId current at that moment. Once loaded it is
        ''' not refreshed, so changing BankId afterwards leaves the old account details in place.
        ''' </summary>
        Public ReadOnly Property BankDetail As GeneralLedger.BankAccountDetailInfo
            Get
                If Not FieldManager.FieldExists(_BankDetailProperty) Then
                    LoadProperty(Of GeneralLedger.BankAccountDetailInfo)(_BankDetailProperty,
                                                                         GeneralLedger.BankAccountDetailInfo.GetObject(Me.BankId))
                End If
                Return GetProperty(Of GeneralLedger.BankAccountDetailInfo)(_BankDetailProperty)
            End Get
        End Property

        Private Shared ReadOnly _LinesProperty As Csla.PropertyInfo(Of BankDepositLineList) = RegisterProperty(Of BankDepositLineList)(Function(c) c.Lines)
        Public ReadOnly Property Lines As BankDepositLineList
            Get
                Return GetProperty(Of BankDepositLineList)(_LinesProperty)
            End Get
        End Property

        Private Shared ReadOnly _UsersProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Users)
        ''' <summary>
        ''' return a string eg '-2,1,2' etc which helps filter the transactions used to create the bank transfer
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.UserCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1000, "")>
        Public Property Users As String
            Get
                Return GetProperty(Of String)(_UsersProperty)
            End Get
            Set(value As String)
                SetProperty(Of String)(_UsersProperty, value)
            End Set
        End Property

#End Region

#Region " Common "

        ''' <summary>
        ''' Security checks are bypassed whenever CanAccess returns True, so the usual per-property
        ''' checks apply only to callers without that access.
        ''' </summary>
        Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
            Get
                Return CanAccess()
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Only BankId owns the list-building rule. Users and InclusiveTransactionDate are
        ''' registered as dependants, so changing either one re-runs the BankId rules and rebuilds
        ''' Lines from all three current values.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of BankDeposit)(AddressOf BuildBankDepositList, _BankIdProperty)

            ValidationRules.AddDependentProperty(_UsersProperty, _BankIdProperty)
            ValidationRules.AddDependentProperty(_InclusiveTransactionDateProperty, _BankIdProperty)

            ' An empty or missing Users string makes the object invalid, which in turn makes
            ' IsSavable False.
            ValidationRules.AddRule(Of BankDeposit)(AddressOf CheckValidUser, _UsersProperty)
        End Sub

        ''' <summary>
        ''' Used as a validation rule for its side effect: it replaces Lines with a fresh list each
        ''' time it runs and always returns True, so it never marks the object invalid. Any Include
        ''' choices made on the previous list are lost.
        ''' </summary>
        Private Shared Function BuildBankDepositList(target As BankDeposit, e As RuleArgs) As Boolean
            target.SetProperty(Of BankDepositLineList)(_LinesProperty, BankDepositLineList.GetList(target.BankId, target.InclusiveTransactionDate, target.Users))
            Return True
        End Function

        Private Shared Function CheckValidUser(target As BankDeposit, e As RuleArgs) As Boolean
            If String.IsNullOrEmpty(target.Users) Then
                e.Description = "Atleast one user must be selected."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Adds to the base savability check that at least one line has Include set. For example, a
        ''' valid deposit whose lines are all unticked cannot be saved.
        ''' </summary>
        Public Overrides ReadOnly Property IsSavable As Boolean
            Get
                If MyBase.IsSavable Then
                    Return Lines.Any(Function(obj) obj.Include)
                End If
                Return False
            End Get
        End Property

#End Region

#Region " Factory "

        ''' <summary>
        ''' Creates a new bank deposit
        ''' </summary>
        Public Shared Function NewObject() As BankDeposit
            Return DataPortal.Create(Of BankDeposit)()
        End Function

        ''' <summary>
        ''' Private, so new deposits come only through NewObject and the data portal.
        ''' </summary>
        Private Sub New()
            'Require factory method
        End Sub

        ''' <summary>
        ''' LoadProperty sets the defaults without firing rules. The base create call runs
        ''' afterwards, so anything it does, such as checking rules, sees the system date and the
        ''' "-2" filter already in place.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(Of Date)(_InclusiveTransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(Of String)(_UsersProperty, "-2")
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Present only to fail clearly; deposits are never read back into this object.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of BankTransfer, Integer))
            Throw New NotImplementedException("Bank deposits are never fetched only created")
        End Sub

        ''' <summary>
        ''' The second attribute argument is the transaction timeout in seconds, 300 here. The
        ''' header insert and the child saves share that single transaction scope, so a failure in
        ''' either rolls both back.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 300)>
        Protected Overrides Sub DataPortal_Insert()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[addBankDeposit]"

                    ' Sent as InputOutput with the current Id, which is 0 for a new object. The
                    ' stored procedure writes the new key back into this parameter.
                    Dim param As IDataParameter = cmd.Parameters.AddWithValue("@BankDepositId", Me.Id)
                    param.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@BankAccountId", Me.BankId)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cmd.ExecuteNonQuery()

                    ' The Id must be loaded before logging and before the child save, because both
                    ' use this key.
                    LoadProperty(Of Integer)(_IdProperty, Convert.ToInt32(param.Value))
                End Using
            End Using

            ApplicationLog.WriteEntry(Me.Id,
                                      Me.GetType(),
                                      ApplicationLogAction.Process)

            ' Saves the Lines children after the header exists, passing this object as parent so
            ' each line can reference the new deposit Id.
            FieldManager.UpdateChildren(Me)
        End Sub

        ''' <summary>
        ''' Present only to fail clearly; a saved deposit is never updated.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Throw New NotImplementedException("Bank deposits are not updated, only inserted")
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of BankTransfer, Integer))
            Throw New NotImplementedException("Bank deposits are not deleted")
        End Sub

#End Region

#Region " Common Methods "

        ''' <summary>
        ''' ToList takes a snapshot of the matching lines first. Flipping Include therefore does not
        ''' change the filter while it is still being enumerated.
        ''' </summary>
        Public Sub UnSelectAll()
            Lines.Where(Function(o) o.Include = True).ToList.ForEach(Sub(o) o.Include = False)
        End Sub

        Public Sub SelectAll()
            Lines.Where(Function(o) o.Include = False).ToList.ForEach(Sub(o) o.Include = True)
        End Sub

        ''' <summary>
        ''' Replaces the whole list from the current bank, date and users, which discards any
        ''' Include selections made so far.
        ''' </summary>
        Public Sub ReloadList()
            SetProperty(Of BankDepositLineList)(_LinesProperty, BankDepositLineList.GetList(Me.BankId, Me.InclusiveTransactionDate, Me.Users))
        End Sub

#Region " Lock Property "

        ''' <summary>
        ''' Returns the constant 1 for every instance. A lock is therefore held on bank deposit
        ''' processing as a whole, not on one deposit record.
        ''' </summary>
        Private ReadOnly Property ILockableObjectId As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

        Private ReadOnly Property ILockableObjectDescription As String Implements ILockableObject.Description
            Get
                Return "Bank Deposit Processing"
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
