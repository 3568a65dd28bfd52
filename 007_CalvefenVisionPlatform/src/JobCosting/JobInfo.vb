' Loads read-only job rows for job costing enquiries. JobInfoList runs a stored procedure and
' first reads a result set that sets up the custom field definitions, fetching them for the list
' only if the enquiry access check passes. It then moves to the next result set and builds one
' JobInfo per row from the shared reader. Each JobInfo copies its columns, turns code and
' description pairs into "code (description)" text, and loads its own custom field values under
' the same access check. A date given to the fetch is sent as @LastRetrievalDate, and no date
' sends no parameter.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Reflection.CslaLookupFramework
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace JobCosting

	<Serializable()> _
	Public NotInheritable Class JobInfo
		Inherits CalvefenReadOnlyBase(Of JobInfo)
		Implements IExtendedPropertyInfoList

		Private _Id As Integer

		Private _code As String

		Private _Description As String

		Private _ExtendedDescription As String

		''' <summary>
		''' Sort code, customer, priority and status start as an empty string and keep it when their
		''' id column is DBNull.
		''' </summary>
		Private _sortCode As String = ""

		Private _Group As String

		Private _Customer As String = ""

		Private _CustomerOrderNumber As String

		Private _IsActive As Boolean

		Private _Priority As String = ""

		Private _Status As String = ""

		Private _advancedJob As Boolean

		Private _postByMethod As String

		''' <summary>
		''' Unlike the other optional lookups, this has no default, so it stays Nothing when
		''' ProjectId is DBNull.
		''' </summary>
		Private _Project As String

		Private _StartDateProperty As System.Nullable(Of DateTime)

		Private _TargetCompletionDateProperty As System.Nullable(Of DateTime)

		Private _ActualCompletionDateProperty As System.Nullable(Of DateTime)

		''' <summary>
		''' Stays Nothing when the enquiry access check fails during the fetch.
		''' </summary>
		Private _extendedProperties As CustomFields(Of JobInfo)

#Region " Business Properties "

		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return _Id
			End Get
		End Property

		Public ReadOnly Property Code() As String
			Get
				Return _code
			End Get
		End Property

		Public ReadOnly Property Description() As String
			Get
				Return _Description
			End Get
		End Property

		Public ReadOnly Property ExtendedDescription() As String
			Get
				Return _ExtendedDescription
			End Get
		End Property

		Public ReadOnly Property SortCode() As String
			Get
				Return _sortCode
			End Get
		End Property

		Public ReadOnly Property Group() As String
			Get
				Return _Group
			End Get
		End Property

		Public ReadOnly Property Customer() As String
			Get
				Return _Customer
			End Get
		End Property

		Public ReadOnly Property CustomerOrderNumber() As String
			Get
				Return _CustomerOrderNumber
			End Get
		End Property

		Public ReadOnly Property IsActive() As Boolean
			Get
				Return _IsActive
			End Get
		End Property

		Public ReadOnly Property Priority() As String
			Get
				Return _Priority
			End Get
		End Property

		Public ReadOnly Property Status() As String
			Get
				Return _Status
			End Get
		End Property

		Public ReadOnly Property AdvancedJob() As Boolean
			Get
				Return _advancedJob
			End Get
		End Property

		Public ReadOnly Property PostByMethod() As String
			Get
				Return _postByMethod
			End Get
		End Property

		Public ReadOnly Property Project() As String
			Get
				Return _Project
			End Get
		End Property


		Public ReadOnly Property StartDate() As DateTime?
			Get
				' A stored DateTime.MinValue or DateTime.MaxValue is reported as no date. A null
				' stored value also comes back as Nothing, because the comparison gives no True
				' result and the stored Nothing is returned.
				Return If(_StartDateProperty = DateTime.MinValue OrElse _StartDateProperty = DateTime.MaxValue, Nothing, _StartDateProperty)
			End Get
		End Property

		Public ReadOnly Property TargetCompletionDate() As DateTime?
			Get
				Return If(_TargetCompletionDateProperty = DateTime.MinValue OrElse _TargetCompletionDateProperty = DateTime.MaxValue, Nothing, _TargetCompletionDateProperty)
			End Get
		End Property


		Public ReadOnly Property ActualCompletionDate() As DateTime?
			Get
				Return If(_ActualCompletionDateProperty = DateTime.MinValue OrElse _ActualCompletionDateProperty = DateTime.MaxValue, Nothing, _ActualCompletionDateProperty)
			End Get
		End Property


		Public ReadOnly Property ExtendedProperties() As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
			Get
				Return _extendedProperties
			End Get
		End Property

#End Region

		Private Sub New()
			' Prevent direct creation.
		End Sub

		''' <summary>
		''' The data portal calls Child_Fetch with this reader, so the caller must already have
		''' moved it onto a row with Read.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobInfo
			Return DataPortal.FetchChild(Of JobInfo)(dr)
		End Function

		Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

			With dr

				_Id = .GetInteger("JobId")
				_code = .GetString("Code")
				_Description = .GetString("Description")
				_ExtendedDescription = .GetString("ExtendedDescription")
				_CustomerOrderNumber = .GetString("CustomerOrderNumber")
				_IsActive = .GetBoolean("IsActive")
				_advancedJob = .GetBoolean("AdvancedJob")
				_postByMethod = .GetString("JobPostByMethod")
				' Group is always formatted with no DBNull check. For example, GroupCode "A1" and
				' GroupDescription "Main" give "A1 (Main)".
				_Group = String.Format("{0} ({1})", .GetString("GroupCode"), _
												.GetString("GroupDescription"))

				' The customer text is built only when a customer is linked; otherwise the empty
				' default remains.
				If Not .IsDBNull("CustomerId") Then
					_Customer = String.Format("{0} ({1})", .GetString("CustomerCode"), _
													.GetString("CustomerDescription"))
				End If

				If Not .IsDBNull("PriorityId") Then
					_Priority = String.Format("{0} ({1})", .GetString("PriorityCode"), _
														   .GetString("PriorityDescription"))
				End If

				If Not .IsDBNull("StatusId") Then
					_Status = String.Format("{0} ({1})", .GetString("StatusCode"), _
														 .GetString("StatusDescription"))
				End If

				If Not .IsDBNull("SortCodeId") Then
					_sortCode = String.Format("{0} ({1})", .GetString("SortCode"), _
														 .GetString("SortCodeDescription"))
				End If

				If Not .IsDBNull("ProjectId") Then
					_Project = String.Format("{0} ({1})", .GetString("ProjectCode"), _
														  .GetString("ProjectDescription"))
				End If

				_StartDateProperty = .GetNullableDateTime("StartDate")
				_TargetCompletionDateProperty = .GetNullableDateTime("TargetCompletionDate")
				_ActualCompletionDateProperty = .GetNullableDateTime("ActualCompletionDate")

				' The values are fetched with this job's id and the same reader, so they come from
				' the current row. When access is denied, ExtendedProperties returns Nothing.
				If JobCosting.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
					_extendedProperties = DataPortal.FetchChild(Of CustomFields(Of JobInfo))(_Id, dr)
				End If

			End With

		End Sub

	End Class

	<Serializable()> _
	Public NotInheritable Class JobInfoList
		Inherits CalvefenReadOnlyListBase(Of JobInfoList, JobInfo)
		Implements IExtendedPropertyInfoList

		Private _ExtendedProperties As ICustomFields

		Public ReadOnly Property ExtendedProperties() As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
			Get
				Return _ExtendedProperties
			End Get
		End Property

		''' <summary>
		''' Names the "Job" cache together with the six related lookups whose text each row embeds,
		''' and is handed to the base list through CacheProperities.
		''' </summary>
		Private _CacheProperties As New CacheRepository("Job", _
			New List(Of String) From { _
			"JobGroup", "Customer", "SortCode", "Priority", "Status", "Project"})

		Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
			Get
				Return _CacheProperties
			End Get
		End Property

		Private Sub New()
			' Prevent direct creation.
		End Sub

		''' <summary>
		''' Retrieve all objects.
		''' </summary>
		Private Sub DataPortal_Fetch()
			' Passes a null date, so the overload below adds no @LastRetrievalDate parameter.
			DataPortal_Fetch(New SingleCriteria(Of JobInfoList, Date?)(Nothing))
		End Sub

		''' <summary>
		''' Retrieve objects according to criteria.
		''' </summary>
		''' <param name="criteria">Critaria values.</param>
		Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobInfoList, Date?))

			' Lifts the read-only lock so Add can fill the list, and silences change events until
			' the load finishes.
			Me.IsReadOnly = False
			RaiseListChangedEvents = False

			Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cm = cn.Connection.CreateCommand

					'Set command
					cm.CommandType = CommandType.StoredProcedure
					cm.CommandText = "[jc].[getJobInfo]"

					'Set timeout
					cm.CommandTimeout = Database.DefaultExtendedCommandTimeOut

					'Parameters.
					If criteria.Value.HasValue Then
						cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
					End If

					'Get all objects.
					Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
						'initialize extended properties
						CustomFields(Of JobInfo).InitFields(GetType(Job).Name, dr)
						'check extended properties access
						If JobCosting.Enquiry.ExtendedPropertyInfoList.CanAccess() Then
							' InitFields has just read the first result set as field definitions
							' keyed by the Job type name. The list-level field set is fetched from
							' them only when access is allowed.
							_ExtendedProperties = DataPortal.FetchChild(Of CustomFields(Of JobInfo))()
						End If
						' Moves to the second result set, which holds the job rows. Reading before
						' this step would read field definition rows instead.
						dr.NextResult()
						While dr.Read
							' Each row goes through JobInfo.GetObject while the reader sits on it.
							Me.Add(JobInfo.GetObject(dr))
						End While
					End Using

				End Using
			End Using

			' Locks the list again and restores change events once every row has been added.
			Me.IsReadOnly = True
			RaiseListChangedEvents = True

		End Sub

	End Class

End Namespace
