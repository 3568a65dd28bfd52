' Models a currency exchange rate revaluation transaction whose object always starts from a
' default list of lines and is then marked old, so it is never treated as new. Save first rejects
' processed objects and checks add, edit and delete permissions. It then calls the base Save with
' the bypass flag raised, which the BypassSecurityChecks override exposes. Processing writes the
' child lines through the field manager inside a company connection. Before the locked rule check,
' each line's Id is locked as a currency through a stored procedure.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Security

Namespace GeneralLedger.Transaction
    <Serializable()> _
    Public NotInheritable Class CurrencyExchangeRate
        Inherits CalvefenTransactionBase(Of CurrencyExchangeRate, CurrencyExchangeRateLineList, CurrencyExchangeRateLine)
        Implements ICurrencyExchangeRateTransaction

        ''' <summary>
        ''' Set to True only while MyBase.Save runs inside Save, and reset in its Finally block, so
        ''' BypassSecurityChecks reports True only during that call.
        ''' </summary>
        Private _bypassSecurityChecks As Boolean = False

#Region "Properties"

        ''' <summary>
        ''' Every instance reports the same fixed Id of 1, whatever lines it holds.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Currency rates let go of their Id's
                Return 1
            End Get
        End Property

        Public ReadOnly Overrides Property TransactionType() As Core.Enumerations.TransactionType
            Get
                Return Core.Enumerations.TransactionType.CurrencyRevaluation
            End Get
        End Property

#End Region

#Region " Business Interface "

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.TransactionDate)
        Public Property TransactionDate() As Date Implements ICurrencyExchangeRateTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

#End Region

#Region " Overridables "

        Protected Overrides ReadOnly Property LockDescription() As String
            Get
                Return "Currency Exchange Rate Variation"
            End Get
        End Property

        ''' <summary>
        ''' Only the single TransactionDate is offered for date checking.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck() As IEnumerable(Of Date)
            Get
                Return New List(Of Date) From {TransactionDate}
            End Get
        End Property

#Region " Security Bypass "

        Protected Overrides ReadOnly Property BypassSecurityChecks() As Boolean
            Get
                Return _bypassSecurityChecks
            End Get
        End Property

        ''' <summary>
        ''' Numbering is off, and DataPortal_Create loads "-" as the transaction number instead.
        ''' </summary>
        Public Overrides ReadOnly Property UseAutomaticNumbering As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Validity is whatever the base reports as IsProcessable, not just this object's own rule
        ''' results.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                Return IsProcessable
            End Get
        End Property

        Public Overrides Function Save() As CurrencyExchangeRate

            ' If this has already been processed then exit - you can't change what has been processed
            If Me.IsProcessed Then
                ' The exception carries the type name and the base's last-modified-by value.
                Throw New ProcessedException(Me.GetType().Name, MyBase._LastModifiedBy)
            End If

            If Not Me.BypassSecurityChecks() Then

                If MyBase.IsNew AndAlso Not CanAdd() Then
                    Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(CurrencyExchangeRate).Name))
                End If

                ' This reads as (not new And not deleted) AndAlso not CanAccess. Because
                ' DataPortal_Create calls MarkOld, a freshly created object is checked here for
                ' edit rights rather than by the CanAdd branch above.
                If Not MyBase.IsNew And Not MyBase.IsDeleted AndAlso Not (CanAccess()) Then
                    Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CurrencyExchangeRate).Name))
                End If

                If MyBase.IsDeleted AndAlso Not CanDelete() Then
                    Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Delete", GetType(CurrencyExchangeRate).Name))
                End If

            End If

            ' Finally clears the flag even when the base Save throws, so later calls run the
            ' checks again.
            Try
                _bypassSecurityChecks = True
                Return MyBase.Save()
            Finally
                _bypassSecurityChecks = False
            End Try

        End Function

        ''' <summary>
        ''' Base postings are added first, then each line adds its own to AutoPostings. Only the
        ''' base receives the Postings list.
        ''' </summary>
        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
            Lines.ToList.ForEach(Sub(obj) obj.AddGeneralLedgerPostings(AutoPostings))
        End Sub

        ''' <summary>
        ''' Processing consists solely of writing the child lines.
        ''' </summary>
        Protected Overrides Sub DoProcess()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Child Handlers "

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            ' base updates parent 
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is CurrencyExchangeRateLine OrElse TypeOf e.ChildObject Is CurrencyExchangeRateLineList Then
                ' if the actual modification was the line then check it
                ' note: it could have been the list that was modified (remove etc)
                '       in which case this call will run the validation rules on the list instead (count > 0)
                CheckRules(_LinesProperty)
            End If
        End Sub

#End Region

#Region "Business Methods"

        ''' <summary>
        ''' Builds a one-column table with one row per line, holding the line's Id as CurrencyId,
        ''' and passes it to lockCurrencyProcessing. For example, lines with Ids 3 and 7 give two
        ''' rows. With no lines the procedure is skipped, and the base locking check still runs
        ''' afterwards.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            Using currencies As New DataTable
                currencies.Columns.Add("CurrencyId", GetType(Integer))
                Lines.ToList.ForEach(Sub(obj) currencies.Rows.Add(obj.Id))
                If currencies.Rows.Count > 0 Then ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", New Dictionary(Of String, Object) From {{"@Currencies", currencies}}, False)
            End Using
            MyBase.DoCheckRulesWithLocking()
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function NewObject() As CurrencyExchangeRate

            ' Creating a new object requires the Edit permission (CanAccess), matching how Save
            ' treats this always-old object.
            If Not CanAccess() Then
                Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CurrencyExchangeRate).Name))
            End If

            Return DataPortal.Create(Of CurrencyExchangeRate)()

        End Function

#End Region

#Region " Base Validation "

        Protected Overrides Sub AddBusinessRules()
            ' always call base
            MyBase.AddBusinessRules()
            ' then add this types
            ValidationRules.AddRule(Of CurrencyExchangeRate)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of CurrencyExchangeRate)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
        End Sub

#End Region

#Region "Constructors"

        Private Sub New()
            MyBase.DisableIEditableObject = True
        End Sub

#End Region

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()
            ' create new default lines
            LoadProperty(_TransactionNumberProperty, "-")
            ' The default date is the system date from the user default manager.
            LoadProperty(Of Date)(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' Lines are loaded as a complete default list rather than starting empty.
            LoadProperty(Of CurrencyExchangeRateLineList)(_LinesProperty, CurrencyExchangeRateLineList.GetList)
            MyBase.DataPortal_Create()
            ' and we should start with a fresh object
            MarkOld()
        End Sub

        ''' <summary>
        ''' Fetch rebuilds the same defaults as Create, so a fetched object and a created one start
        ''' identical.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            ' create new default lines
            DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Insert and Update do nothing; the child lines are written by DoInsertUpdate, which
        ''' DoProcess calls.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete()
            ' Deletion is always refused.
            Throw New InvalidOperationException("Cannot delete a CurrencyExchangeRate object")
        End Sub

        Private Sub DoInsertUpdate()
            ' we always call the fieldmanager update as we will not just be used for inserts
            Using ctx = Platform.Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' Children are updated while the company platform connection opened by the Using
                ' block is held, and it is released when the block ends.
                MyBase.FieldManager.UpdateChildren(Me)
            End Using
        End Sub

#End Region

    End Class
End Namespace
