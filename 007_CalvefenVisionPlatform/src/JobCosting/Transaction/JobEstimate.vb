' Represents a job-cost estimate as a CSLA business object that reads, writes and deletes its
' header row through the [jc] stored procedures and holds a child list of estimate lines. Fetch
' reads the header from the first result set and the lines from the second, then checks rules and
' loads extended properties by estimate id. Save merges the header first, gets back the id and
' modification time through InputOutput parameters, writes a log entry, and only then saves the
' children. Once the estimate is invoiced, processed or accepted, the status-write check,
' IsSavable and the validation rules restrict further edits.
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core

Namespace JobCosting.Transaction

	<Serializable()>
	Public Class JobEstimate
		Inherits JobTransaction(Of JobEstimate, JobEstimateLineList, JobEstimateLine)
		Implements IExtendedProperty

#Region "Properties"

		Public ReadOnly Property ParentID() As Integer Implements IExtendedProperty.ParentID
			Get
				' The estimate id doubles as the owner key for its extended properties, matching
				' the key used when OnFetch loads them.
				Return MyBase.Id
			End Get
		End Property

		Public Overrides ReadOnly Property TransactionType() As Enumerations.TransactionType
			Get
				Return Enumerations.TransactionType.JobEstimate
			End Get
		End Property

		''' <summary>
		''' Always zero for an estimate, whatever the lines hold.
		''' </summary>
		Public Overrides ReadOnly Property ActualCostVsEstimatedCostPercentage() As Decimal
			Get
				Return 0D
			End Get
		End Property

#End Region

#Region "Extended Properties"

		Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
		Private Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)

		Public Overloads ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
			Get
				Return GetProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty)
			End Get
		End Property

		''' <summary>
		''' Non calculated properties to extend every invoice line
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Public ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList
			Get
				' Loaded lazily on first read and kept in the field manager afterwards.
				' TransactionType is JobEstimate, so the template name is "JobEstimateLine",
				' looked up with id 0.
				If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
					LoadProperty(Of ExtendedPropertyTemplateItemInfoList)(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(Enumerations.TransactionType), TransactionType)), 0))
				End If

				Return GetProperty(Of ExtendedPropertyTemplateItemInfoList)(_LinesExtendedPropertiesProperty)
			End Get
		End Property

#End Region

#Region "Methods"

		Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
			MyBase.OnChildChanged(e)
			' Any edit to the line list or to a single line is raised as a change of the Lines
			' property. That re-runs the rules attached to Lines, such as
			' PreventDeleteOfProcessedLines.
			If TypeOf e.ChildObject Is JobEstimateLineList OrElse TypeOf e.ChildObject Is JobEstimateLine Then
				PropertyHasChanged(_LinesProperty.Name)
			End If
		End Sub

		Protected Overrides Function GetBatchNo() As Integer
			' Estimates carry no batch number; zero is returned in every case.
			Return 0
		End Function

		Public Overrides ReadOnly Property IsSavable() As Boolean
			Get
				' A processed estimate cannot be saved even when dirty and valid.
				Return MyBase.IsSavable AndAlso Not IsProcessed
			End Get
		End Property

		Protected Overrides ReadOnly Property AllowWriteAfterProcess() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As List(Of Enumerations.TransactionType)
			Get
				' A new empty list on each call, so no transaction type can serve as a source for
				' an estimate.
				Return New List(Of Enumerations.TransactionType)
			End Get
		End Property

		Protected Overrides Sub CloneAsNew()
			MyBase.CloneAsNew()
			' After the base copy, the status is reset so that a cloned estimate starts as Pending
			' whatever the source's status was.
			LoadProperty(_JobEstimateStatusProperty, Enumerations.JobEstimateStatus.Pending)
		End Sub

		Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
			' Status has its own check. It is writable while no line is invoiced, which includes
			' an empty line list, and the processed or accepted check below does not apply to it.
			If propertyName.Equals(_JobEstimateStatusProperty.Name) Then
				' can only change status if no lines are invoiced
				Return Not Lines.Any(Function(obj) obj.IsInvoiced)
			Else
				' Every other property is locked once the estimate is both processed and Accepted.
				' A processed estimate in another status defers to the base check.
				If IsProcessed AndAlso JobEstimateStatus = Enumerations.JobEstimateStatus.Accepted Then
					Return False
				Else
					Return MyBase.CanWriteProperty(propertyName)
				End If
			End If
		End Function

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()
			' Rejects a duplicate automatic number by checking JobEstimateNumber in
			' [jc].[JobEstimate], using JobEstimateId to identify this row.
			ValidationRules.AddRule(Of JobEstimate, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed, _
			New NoAutoNumberDuplicatesAllowedArgs( _
			_TransactionNumberProperty, _IdProperty.Name, _
			_IsAutomaticProperty.Name, "[jc].[JobEstimate]", "JobEstimateNumber", "JobEstimateId", Nothing))

			ValidationRules.AddRule(Of JobEstimate)(AddressOf PreventDeleteOfProcessedLines, _
			_LinesProperty)

			' Priority 0 puts the required-status check ahead of the priority-2 stop-estimates
			' check on the job.
			ValidationRules.AddRule(Of JobEstimate)(AddressOf IsRequired, _
			_JobEstimateStatusProperty, 0)

			ValidationRules.AddRule(Of JobEstimate)(AddressOf StopEstimatesValidated, _
			_JobProperty, 2)

		End Sub

		Private Shared Function PreventDeleteOfProcessedLines(ByVal target As JobEstimate, ByVal e As RuleArgs) As Boolean
			' Breaks only when the estimate is processed and a deleted line is reported as used.
			' Unprocessed estimates may drop any line.
			If target.IsProcessed AndAlso target.Lines.IsAnyDeletedLineUsed Then
				e.Description = "Cannot delete lines after estimate has been processed and the line is reference in another transaction"
				Return False
			Else

				Return True
			End If
		End Function

		Private Shared Function StopEstimatesValidated(ByVal target As JobEstimate, ByVal e As RuleArgs) As Boolean
			' Processed estimates are exempt, so a job's stop flag set later does not invalidate
			' them.
			If target.IsProcessed Then
				Return True
			End If

			If target.JobDetails.StopEstimates Then
				' A reason that is only blanks trims to empty and gives the short message. A
				' non-empty reason is appended on a new line.
				If target.JobDetails.HoldReason.Trim <> String.Empty Then
					e.Description = String.Format("Job is flagged to stop estimates! {0} Reason: {1}", Environment.NewLine, target.JobDetails.HoldReason)
				Else
					e.Description = "Job is flagged to stop estimates!"
				End If
				Return False
			Else
				Return True
			End If
		End Function

		Private Sub New()
			' require use of factory methods
		End Sub

		Public Overloads Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As JobEstimate

			' Resolves the number to an id with a parameterised scalar query. A missing row yields
			' no value, which leads to DoesNotExistException instead of a fetch.
			Dim id As Integer? =
				ScalarCommand.Execute(Of Integer?)(
					String.Format("SELECT {0} FROM {1} WHERE {2} = @TransactionNumber",
					 "JobEstimateId", "[jc].[JobEstimate]", "JobEstimateNumber"), "@TransactionNumber", transactionNumber)

			If id.HasValue Then
				Return GetObject(sourceObject, id.Value)
			Else
				Throw New DoesNotExistException(GetType(JobEstimate))
			End If

		End Function

		''' <summary>
		''' Load default values
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub OnCreate()
			' New estimates start with an empty line list, Pending status and the
			' extended-property set for id 0.
			LoadProperty(Of JobEstimateLineList)(_LinesProperty, JobEstimateLineList.NewList())
			LoadProperty(_JobEstimateStatusProperty, Enumerations.JobEstimateStatus.Pending)
			LoadProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimate).Name, 0))
		End Sub

		Protected Overrides Sub OnFetch(Id As Integer)

			Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[jc].[getJobEstimate]"

					cmd.Parameters.AddWithValue("@JobEstimateId", Id)

					Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)

						' No header row means the id does not exist, and the exception is raised.
						If dr.Read Then

							LoadProperty(_IdProperty, dr.GetInteger("JobEstimateId"))
							LoadProperty(_TransactionNumberProperty, dr.GetString("JobEstimateNumber"))
							' The automatic flag is set only when automatic numbering is in use;
							' otherwise it is left as it is.
							If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
							LoadProperty(_JobProperty, dr.GetInteger("JobId"))
							LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
							LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
							LoadProperty(_NotesProperty, dr.GetString("Notes"))
							LoadProperty(_JobEstimateStatusProperty, dr.GetEnum(Of Enumerations.JobEstimateStatus)("JobEstimateStatusId"))
							LoadProperty(_LocationProperty, dr.GetInteger("LocationId"))

							' A posted row is marked processed, which feeds IsSavable,
							' CanWriteProperty and the rules.
							If dr.GetBoolean("IsPosted") Then MarkProcessed()

							_CreatedBy = dr.GetString("CreatedBy")
							_CreationDateTime = dr.GetDateTime("CreatedOn")
							_LastModifiedBy = dr.GetString("LastModifiedBy")
							_LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

							' Lines come from the procedure's second result set, so they must be
							' read after the header row. Rules are checked only once the lines are
							' loaded, because some rules inspect them.
							dr.NextResult()
							LoadProperty(Of JobEstimateLineList)(_LinesProperty, JobEstimateLineList.GetList(dr))
							CheckRules(ValidationRuleState.OnFetch)
						Else
							Throw New DoesNotExistException(Me.GetType())
						End If

					End Using

				End Using

				' Runs after the reader is closed but while the connection manager is still open.
				LoadProperty(Of ExtendedPropertyList)(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(JobEstimate).Name, Id))

			End Using

		End Sub

		Protected Overrides Sub OnInsertUpdate(IsPosted As Boolean)

			Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[jc].[mergeJobEstimate]"

					Dim id As SqlParameter = _
						cmd.Parameters.AddWithValue("@JobEstimateId", Me.Id)
					' InputOutput, so a new row's generated id comes back here and is loaded
					' further down.
					id.Direction = ParameterDirection.InputOutput

					Dim modifiedOn As SqlParameter = _
						cmd.Parameters.AddWithValue("@LastModifiedOn", Date.Now)
					' The procedure may replace the sent time; the returned value is what ends up
					' in _LastModifiedDateTime.
					modifiedOn.Direction = ParameterDirection.InputOutput

					' An automatic number is drawn only for a new estimate and before the
					' parameter is added, so the stored row carries it. Existing estimates keep
					' their number.
					If IsAutomatic AndAlso IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType()))

					cmd.Parameters.AddWithValue("@JobEstimateNumber", TransactionNumber)
					cmd.Parameters.AddWithValue("@JobId", Job)
					cmd.Parameters.AddWithValue("@Reference", Reference)
					cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
					cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)

					cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
					cmd.Parameters.AddWithValue("@TotalCharge", TotalCharge)
					' @TotalCost receives the base-currency total, while @ForeignTotal receives
					' TotalCost.
					cmd.Parameters.AddWithValue("@TotalCost", TotalBaseCost)
					cmd.Parameters.AddWithValue("@ForeignTotal", TotalCost)
					cmd.Parameters.AddWithValue("@Notes", Notes)
					cmd.Parameters.AddWithValue("@JobEstimateStatusId", JobEstimateStatus)
					cmd.Parameters.AddWithValue("@LocationId", Location)

					cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
					cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

					cmd.ExecuteNonQuery()

					_LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
					_LastModifiedDateTime = Convert.ToDateTime(modifiedOn.Value)

					If IsPosted Then
						' The log action is Process when posting. Otherwise IsNew, still true at
						' this point, chooses Add or Update.
						ApplicationLog.WriteEntry(Convert.ToInt32(id.Value), Me.GetType(), ApplicationLogAction.Process)
					Else
						ApplicationLog.WriteEntry(Convert.ToInt32(id.Value), Me.GetType(), If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Update))
					End If

					' The new id, creator and creation time are copied from the save's output
					' while IsNew still identifies an insert.
					If IsNew() Then
						LoadProperty(Of Integer)(_IdProperty, Convert.ToInt32(id.Value))
						_CreatedBy = _LastModifiedBy
						_CreationDateTime = _LastModifiedDateTime
					End If

					' Children are saved last, after the parent row is written and its id loaded.
					FieldManager.UpdateChildren(Me)

				End Using

			End Using

		End Sub

		''' <summary>
		''' Delete transaction from database
		''' </summary>
		''' <remarks></remarks>
		Protected Overrides Sub OnDelete(Id As Integer)

			Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				' The delete log entry is written before the delete procedure runs.
				ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Delete)

				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[jc].[deleteJobEstimate]"

					cmd.Parameters.AddWithValue("@JobEstimateId", Id)

					cmd.ExecuteNonQuery()

				End Using

			End Using

		End Sub

#End Region

	End Class

End Namespace
