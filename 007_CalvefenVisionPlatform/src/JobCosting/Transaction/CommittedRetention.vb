' Loads one job-costing retention row for display or for splitting, checks a proposed split
' against the row's original amount, and saves the split through a stored procedure. GetObject
' sends the id and split flag to DataPortal_Fetch, which reads the row, keeps the loaded Amount as
' OriginalAmount, and in split mode seeds the split fields before running the rules.
' ValidateSplitAmount recalculates Amount from OriginalAmount and SplitAmount whenever SplitAmount
' changes, and CanWriteProperty makes the split fields editable only in split mode.
' DataPortal_Update passes the due dates and split amount to the procedure, then records the
' returned modification time and writes an audit entry.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction

    <Serializable()> Public Class CommittedRetention
        Inherits CalvefenBusinessBase(Of CommittedRetention)
        Implements ILockableObject

#Region " Private Members "

        ''' <summary>
        ''' Carries the retention id and the split-mode flag through the data portal to
        ''' DataPortal_Fetch; it is serializable because the portal may move criteria across a
        ''' process boundary.
        ''' </summary>
        <Serializable()> _
        Private Class CommittedRetentionCriteria
            Inherits CriteriaBase

            Private _id As Integer
            Private _retentionSplitMode As Boolean

            Public ReadOnly Property Id As Integer
                Get
                    Return _id
                End Get
            End Property

            Public ReadOnly Property RetentionSplitMode As Boolean
                Get
                    Return _retentionSplitMode
                End Get
            End Property

            Public Sub New(id As Integer, retentionSplitMode As Boolean)
                _id = id
                _retentionSplitMode = retentionSplitMode
            End Sub
        End Class

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private so that instances come only from GetObject or the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Properties "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _JobIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobId)

        Public ReadOnly Property JobId As Integer
            Get
                Return GetProperty(_JobIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)

        Public ReadOnly Property CustomerId As Integer
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)

        Public ReadOnly Property Amount As Decimal
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the Amount read from the database, left unchanged by split edits, so every split
        ''' is measured against the stored value and a failed split can restore Amount from it.
        ''' </summary>
        Private Shared ReadOnly _OriginalAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.OriginalAmount)

        Public ReadOnly Property OriginalAmount As Decimal
            Get
                Return GetProperty(_OriginalAmountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)

        Public ReadOnly Property TaxCodeId As Integer
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DueDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.DueDate)

        <Required>
        Public Property DueDate As DateTime
            Get
                Return GetProperty(_DueDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_DueDateProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)

        Public ReadOnly Property SourceId As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionTypeId)

        Public ReadOnly Property TransactionTypeId As Integer
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property LockableDescription As String Implements ILockableObject.Description
            Get
                ' Formats the numeric TransactionTypeId with the general format, so the text
                ' passed to ToFriendlyName is the digits of the id (12 gives "12"), not a type
                ' name.
                Return Me.TransactionTypeId.ToString("G").ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Set only by DataPortal_Create (False) and DataPortal_Fetch (from the criteria); there is
        ''' no setter, so the mode is fixed for the object's lifetime.
        ''' </summary>
        Protected Shared ReadOnly _SplitRetentionModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SplitRetentionMode)

        Private ReadOnly Property SplitRetentionMode As Boolean
            Get
                Return GetProperty(_SplitRetentionModeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SplitAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SplitAmount)

        Public Property SplitAmount As Decimal
            Get
                Return GetProperty(_SplitAmountProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_SplitAmountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SplitDueDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.SplitDueDate)

        Public Property SplitDueDate As DateTime
            Get
                Return GetProperty(_SplitDueDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_SplitDueDateProperty, value)
            End Set
        End Property

#End Region

#Region " Business Methods "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' The split fields are writable only in split mode. Amount is always refused here
            ' because it is derived; the code changes it only through LoadProperty.
            If propertyName.Equals(_SplitDueDateProperty.Name) OrElse propertyName.Equals(_SplitAmountProperty.Name) Then
                Return Me.SplitRetentionMode
            ElseIf propertyName.Equals(_AmountProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides ReadOnly Property BypassSecurityChecks As Boolean
            Get
                ' Takes the result from the CanAccess check on CalvefenGeneralBusinessBase for
                ' this type.
                Return CalvefenGeneralBusinessBase(Of CommittedRetention).CanAccess()
            End Get
        End Property

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached to SplitAmount, so Amount is recalculated each time SplitAmount
            ' is set or the rules are checked.
            ValidationRules.AddRule(Of CommittedRetention)(AddressOf ValidateSplitAmount, _SplitAmountProperty)
        End Sub

        ''' <summary>
        ''' If no change or change in amount conflicts with retention sign, then reset AMount to original amount
        ''' and return an error
        ''' </summary>
        Private Shared Function ValidateSplitAmount(target As CommittedRetention, e As RuleArgs) As Boolean
            ' Outside split mode, the rule passes without touching Amount.
            If Not target.SplitRetentionMode Then
                Return True
            ElseIf (target.OriginalAmount < 0 AndAlso
                 (target.SplitAmount >= 0 OrElse target.SplitAmount <= target.OriginalAmount)) OrElse
                (target.OriginalAmount > 0 AndAlso
                 (target.SplitAmount <= 0 OrElse target.SplitAmount >= target.OriginalAmount)) Then

                ' A split that fails the check puts Amount back to its fetched value, so no partly
                ' applied split stays visible.
                target.LoadProperty(_AmountProperty, target.OriginalAmount)

                ' The message depends only on the sign of OriginalAmount. An OriginalAmount of
                ' exactly 0 never reaches this branch, because neither sign test is true.
                e.Description = If(target.OriginalAmount < 0,
                                   "The new split retention amount must be a negative value and greater than the existing retention amount.",
                                   "The new split retention amount must be a positive value and less than the existing retention amount.")

                e.Severity = RuleSeverity.Error
                Return False
            Else
                ' The split part leaves the retention, and the remainder stays in Amount. For
                ' example, OriginalAmount 100 and SplitAmount 30 give Amount 70, and -100 with -30
                ' gives -70. A SplitAmount of 0 or 100 against 100, or 10 against -100, fails
                ' above. When OriginalAmount is 0, Amount becomes the negated SplitAmount.
                target.LoadProperty(_AmountProperty, target.OriginalAmount - target.SplitAmount)
                Return True
            End If
        End Function
#End Region

#Region " Factory Methods "

        Public Shared Function GetObject(id As Integer, retentionSplitMode As Boolean) As CommittedRetention
            ' The split flag goes with the id so the fetch can seed the split fields before the
            ' rules run.
            Return DataPortal.Fetch(Of CommittedRetention)(New CommittedRetentionCriteria(id, retentionSplitMode))
        End Function

        Protected Overrides Sub DataPortal_Create()
            MyBase.DataPortal_Create()
            ' New objects always start outside split mode.
            LoadProperty(_SplitRetentionModeProperty, False)
        End Sub

        Private Sub DataPortal_Fetch(criteria As CommittedRetentionCriteria)
            ' Loaded first so the rest of the fetch and the rule check see the mode that was asked
            ' for.
            LoadProperty(_SplitRetentionModeProperty, criteria.RetentionSplitMode)

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' The table and column names are fixed literals, and the id is passed as a
                    ' parameter.
                    cm.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @RetentionId",
                                                   "[jc].[Retention]", "RetentionId")
                    cm.Parameters.AddWithValue("@RetentionId", criteria.Id)

                    Using edr = New ExtendedSafeDataReader(cm.ExecuteReader)
                        ' A missing row raises DoesNotExistException rather than returning an
                        ' empty object.
                        If Not edr.Read() Then Throw New DoesNotExistException(GetType(CommittedRetention))

                        With edr
                            LoadProperty(_IdProperty, .GetInteger("RetentionId"))
                            LoadProperty(_JobIdProperty, .GetInteger("JobId"))
                            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
                            LoadProperty(_AmountProperty, .GetDecimal("Amount"))
                            ' Copies the value just loaded into Amount, so OriginalAmount and
                            ' Amount start equal.
                            LoadProperty(_OriginalAmountProperty, ReadProperty(_AmountProperty))
                            LoadProperty(_TaxCodeIdProperty, .GetInteger("TaxCodeId"))
                            LoadProperty(_DueDateProperty, .GetDateTime("DueOn"))
                            LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                            LoadProperty(_TransactionTypeIdProperty, .GetInteger("TransactionTypeId"))

                            If criteria.RetentionSplitMode Then
                                ' In split mode, the new part defaults to the current due date and
                                ' to zero. When ValidateSplitAmount runs against a zero
                                ' SplitAmount, it reports an error for any nonzero OriginalAmount,
                                ' so a usable split amount has to be entered before the object
                                ' validates.
                                LoadProperty(_SplitDueDateProperty, ReadProperty(_DueDateProperty))
                                LoadProperty(_SplitAmountProperty, 0D)
                            End If

                            CheckRules(ValidationRuleState.OnFetch)
                        End With

                    End Using

                End Using
            End Using
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Update()
            ' This object is only ever saved as an update of an existing row, and all of the work
            ' is done in DoInsertUpdate.
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DoInsertUpdate()

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = System.Data.CommandType.StoredProcedure
                    cm.CommandText = "[jc].[splitRetention]"

                    ' Sent as InputOutput with the current time. After execution, the value the
                    ' procedure returns is read back as the last-modified time.
                    Dim lastUpdated = cm.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastUpdated.Direction = ParameterDirection.InputOutput

                    With cm.Parameters
                        .AddWithValue("@RetentionId", Id)
                        .AddWithValue("@DueOn", Me.DueDate)
                        ' @SplitDueOn is added only in split mode. @SplitAmount is always sent,
                        ' and it stays at its default 0 unless a split was entered.
                        If SplitRetentionMode Then
                            .AddWithValue("@SplitDueOn", Me.SplitDueDate)
                        End If
                        .AddWithValue("@SplitAmount", Me.SplitAmount)

                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "<application-key>")
                    End With

                    cm.ExecuteNonQuery()

                    ' Update Local Values
                    _LastModifiedDateTime = DirectCast(lastUpdated.Value, DateTime)
                    ' The local audit fields mirror the save. The creation fields are filled only
                    ' while IsNew is still true.
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    'Record change to audit log
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Created, ApplicationLogAction.Updated))
                End Using
            End Using
        End Sub

#End Region

    End Class


End Namespace
