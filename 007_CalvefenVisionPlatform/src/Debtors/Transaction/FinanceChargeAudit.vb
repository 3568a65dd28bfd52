' Records one finance charge audit entry for a debtor as a CSLA business object: the customer, the
' source and resulting transactions, the percentage applied, the outstanding value it applied to
' and the charge produced. Instances come only through the CSLA data portal. Create seeds an
' identifier from GetNextId, and fetch loads one row from the FinanceChargeAuditLog table. Insert
' and update both run DoInsertUpdate, which calls one merge stored procedure inside a transaction
' scope, then reads the identifier and last-modified stamp back and refreshes the audit fields
' held by the base class. Deletion is refused.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Transaction


	<Serializable()>
	Public Class FinanceChargeAudit
		Inherits CalvefenBusinessBase(Of FinanceChargeAudit)
		Implements ILockableObject

		''' <summary>
		''' Each field registers a managed property with CSLA so GetProperty and SetProperty can
		''' apply rules and track changes; the lambda names the public property the field backs.
		''' </summary>
		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
			RegisterProperty(Of Integer)(Function(c) c.Id)

		Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) =
			RegisterProperty(Of Integer)(Function(c) c.CustomerId)

		Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) =
			RegisterProperty(Of Date)(Function(c) c.TransactionDate)

		Private Shared ReadOnly _SourceTransactionIdProperty As PropertyInfo(Of Integer) =
			RegisterProperty(Of Integer)(Function(c) c.SourceTransactionId)

		Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) =
			RegisterProperty(Of Integer)(Function(c) c.TransactionId)

		Private Shared ReadOnly _PercentageProperty As PropertyInfo(Of Decimal) =
			RegisterProperty(Of Decimal)(Function(c) c.Percentage)

		Private Shared ReadOnly _OutstandingValueProperty As PropertyInfo(Of Decimal) =
			RegisterProperty(Of Decimal)(Function(c) c.OutstandingValue)

		Private Shared ReadOnly _FinanceChargeValueProperty As PropertyInfo(Of Decimal) =
			RegisterProperty(Of Decimal)(Function(c) c.FinanceChargeValue)

#Region " Public Interface "

		''' <summary>
		''' Read-only to callers; only the data portal methods assign it, through LoadProperty,
		''' which bypasses the write checks that SetProperty applies.
		''' </summary>
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return (GetProperty(_IdProperty))
			End Get
		End Property

		Public Property CustomerId() As Integer
			Get
				Return (GetProperty(_CustomerIdProperty))
			End Get
			Set(ByVal Value As Integer)
				SetProperty(_CustomerIdProperty, Value)
			End Set
		End Property


		Public Property TransactionDate() As Date
			Get
				Return (GetProperty(_TransactionDateProperty))
			End Get
			Set(ByVal Value As Date)
				SetProperty(_TransactionDateProperty, Value)
			End Set
		End Property

		Public Property SourceTransactionId() As Integer
			Get
				Return (GetProperty(_SourceTransactionIdProperty))
			End Get
			Set(ByVal value As Integer)
				SetProperty(_SourceTransactionIdProperty, value)
			End Set
		End Property

		Public Property TransactionId() As Integer
			Get
				Return (GetProperty(_TransactionIdProperty))
			End Get
			Set(ByVal value As Integer)
				SetProperty(_TransactionIdProperty, value)
			End Set
		End Property

		Public Property Percentage() As Decimal
			Get
				Return (GetProperty(_PercentageProperty))
			End Get
			Set(ByVal value As Decimal)
				SetProperty(_PercentageProperty, value)
			End Set
		End Property

		Public Property OutstandingValue() As Decimal
			Get
				Return (GetProperty(_OutstandingValueProperty))
			End Get
			Set(ByVal value As Decimal)
				SetProperty(_OutstandingValueProperty, value)
			End Set
		End Property

		Public Property FinanceChargeValue() As Decimal
			Get
				Return (GetProperty(_FinanceChargeValueProperty))
			End Get
			Set(ByVal value As Decimal)
				SetProperty(_FinanceChargeValueProperty, value)
			End Set
		End Property

		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
			Return MyBase.CanWriteProperty(propertyName)
		End Function

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()
		End Sub

#End Region

#Region " Constructor "

		''' <summary>
		''' Private so callers cannot construct it directly; the data portal builds instances by
		''' reflection.
		''' </summary>
		Private Sub New()
			' Prevent direct creation
		End Sub

#End Region

#Region " Data Access "

		Protected Overrides Sub DataPortal_Create()
			' Seeds Id before the base create runs, so a new object already carries an identifier
			' that is later sent as the input side of the procedure's identifier parameter.
			LoadProperty(_IdProperty, GetNextId())
			MyBase.DataPortal_Create()
		End Sub

		Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FinanceChargeAudit, Integer))
			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.Text
					cmd.CommandText = String.Format("SELECT * FROM {0} WHERE ID = @ID", "[dr].[FinanceChargeAuditLog]")
					cmd.Parameters.AddWithValue("@Id", criteria.Value)

					Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
						' With no matching row the fetch fails with DoesNotExistException instead
						' of returning an object full of default values; only the first row read
						' is used.
						If Not sdr.Read Then Throw New DoesNotExistException(GetType(FinanceChargeAudit))
						LoadProperty(_IdProperty, sdr.GetInteger("FinanceChargeAuditLogId"))
						LoadProperty(_CustomerIdProperty, sdr.GetInteger("CustomerId"))
						LoadProperty(_TransactionDateProperty, sdr.GetDateTime("TransactionDate"))
						LoadProperty(_SourceTransactionIdProperty, sdr.GetInteger("SourceTransactionId"))
						LoadProperty(_TransactionIdProperty, sdr.GetInteger("TransactionId"))
						LoadProperty(_PercentageProperty, sdr.GetDecimal("Percentage"))
						LoadProperty(_OutstandingValueProperty, sdr.GetDecimal("OutstandingValue"))
						LoadProperty(_FinanceChargeValueProperty, sdr.GetDecimal("FinanceChargeValue"))

					End Using
				End Using
			End Using
		End Sub

		''' <summary>
		''' Runs under a TransactionScope, so an exception thrown inside DoInsertUpdate rolls back
		''' the database work done in that scope.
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
		Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of FinanceChargeAudit, Integer))
			' Any delete request through the data portal fails here, so audit rows persist once
			' saved.
			Throw New NotSupportedException("Audit log entries cannot be deleted")
		End Sub

		Private Sub DoInsertUpdate()
			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd = cm.Connection.CreateCommand
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[dr].[mergeFinanceChargeAuditLog]"

					' InputOutput lets the procedure hand back the stored identifier, which is
					' read after ExecuteNonQuery.
					Dim pId = cmd.Parameters.AddWithValue("@FinanceChargeAuditLogId", Me.Id)
					pId.Direction = ParameterDirection.InputOutput

					' The local time goes in; whatever the procedure returns in this parameter
					' becomes the object's last-modified stamp.
					Dim pLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now())
					pLastModifiedOn.Direction = ParameterDirection.InputOutput

					With cmd
						.Parameters.AddWithValue("@SourceTransactionId", Me.SourceTransactionId)
						.Parameters.AddWithValue("@TransactionId", Me.TransactionId)
						.Parameters.AddWithValue("@Percentage", Me.Percentage)
						.Parameters.AddWithValue("@OutstandingValue", Me.OutstandingValue)
						.Parameters.AddWithValue("@FinanceChargeValue", Me.FinanceChargeValue)
						.Parameters.AddWithValue("@CustomerId", Me.CustomerId)
						.Parameters.AddWithValue("@TransactionDate", Me.TransactionDate)
						' The current principal's user name is sent as the modifier and is also
						' copied into the local audit field below.
						.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
						.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
						.ExecuteNonQuery()
					End With

					' CInt fails with an InvalidCastException if the procedure leaves the
					' identifier as DBNull.
					Me.LoadProperty(_IdProperty, CInt(pId.Value))

					_LastModifiedDateTime = CDate(pLastModifiedOn.Value)
					_LastModifiedBy = Security.Principal.CurrentPrincipal.UserName

					' IsNew is still true at this point because CSLA marks the object old only
					' after the insert method returns, so a first save copies the modification
					' stamp and user into the creation fields.
					If Me.IsNew Then
						_CreationDateTime = _LastModifiedDateTime
						_CreatedBy = _LastModifiedBy
					End If
				End Using
			End Using
		End Sub

#End Region

#Region "ILockableObject - Not in use here"

		''' <summary>
		''' Explicit private implementations satisfy ILockableObject; Description has no text and
		''' LockableId reuses the record Id.
		''' </summary>
		Private ReadOnly Property Description As String Implements ILockableObject.Description
			Get
				Return ""
			End Get
		End Property

		Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
			Get
				Return Id
			End Get
		End Property
#End Region
	End Class
End Namespace
