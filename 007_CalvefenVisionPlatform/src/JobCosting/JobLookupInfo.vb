' Builds a job lookup list for lookup and checked combo controls. JobLookupInfoList first adds a
' "(None)" entry with id -1, then one JobLookupInfo per row of a text query over the job table,
' ordered by code. When a date is given, only rows whose LastModifiedOn is at or after it are
' read. The list turns on the cached dictionary and uses a "Job" cache repository with no related
' names.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Reflection.CslaLookupFramework
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Cache

Namespace JobCosting

	<Serializable()> _
	Public NotInheritable Class JobLookupInfo
		Inherits CalvefenReadOnlyBase(Of JobLookupInfo)
		Implements ILookupInfo, IComboCheckedList

		Private _Id As Integer

		Private _code As String

		Private _description As String

		Private _active As Boolean

		Private _customerId As Integer

		Private _advanced As Boolean

#Region " Business Properties "

		Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id
			Get
				Return _Id
			End Get
		End Property

		Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code
			Get
				Return _code
			End Get
		End Property

		Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description
			Get
				Return _description
			End Get
		End Property

		Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
			Get
				Return _active
			End Get
		End Property

		Public ReadOnly Property CustomerId() As Integer
			Get
				Return _customerId
			End Get
		End Property

		Public ReadOnly Property Advanced() As Boolean
			Get
				Return _advanced
			End Get
		End Property

#End Region

		Private Sub New()
			' Prevent direct creation.
		End Sub

		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobLookupInfo
			Return DataPortal.FetchChild(Of JobLookupInfo)(dr)
		End Function

		Friend Shared Function NewObject() As JobLookupInfo
			' The placeholder entry has id -1 and "(None)" as both code and description. Its
			' Active and Advanced flags stay False and CustomerId stays 0.
			Return New JobLookupInfo With {._Id = -1, ._code = "(None)", ._description = "(None)"}
		End Function

		Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

			With dr

				_Id = .GetInteger("JobId")
				_code = .GetString("Code")
				_description = .GetString("Description")
				_active = .GetBoolean("IsActive")
				_customerId = .GetInteger("CustomerId")
				_advanced = .GetBoolean("AdvancedJob")

			End With

		End Sub

	End Class

	<Serializable()> _
	Public NotInheritable Class JobLookupInfoList
		Inherits CalvefenReadOnlyListBase(Of JobLookupInfoList, JobLookupInfo)

		''' <summary>
		''' Passes Nothing for the related names, unlike the six names JobInfoList lists.
		''' </summary>
		Private _cacheProperties As New CacheRepository("Job", Nothing)

		Friend Overrides ReadOnly Property CacheProperities As CacheRepository
			Get
				Return _cacheProperties
			End Get
		End Property

		Protected Overrides ReadOnly Property UseCachedDictionary As Boolean
			Get
				Return True
			End Get
		End Property

		Private Sub New()
			' Prevent direct creation.
		End Sub

		''' <summary>
		''' Retrieve all objects.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch()
			DataPortal_Fetch(New SingleCriteria(Of JobLookupInfoList, Date?)(Nothing))
		End Sub

		''' <summary>
		''' Retrieve all objects.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobLookupInfoList, Date?))

			' Unlocks the list so Add works and holds back change events until it is relocked.
			IsReadOnly = False
			RaiseListChangedEvents = False

			'Add default "None" object
			Add(JobLookupInfo.NewObject)

			Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cm = cn.Connection.CreateCommand

					'command.
					cm.CommandType = CommandType.Text
					' Only fixed column and table names go through String.Format, producing
					' "SELECT JobId,Code,Description,IsActive,AdvancedJob,CustomerId FROM
					' [jc].[Job]".
					cm.CommandText = String.Format("SELECT {0},{1},{2},{3},{4},{5} FROM {6}", _
												   "JobId", _
												   "Code", _
												   "Description", _
												   "IsActive", _
												   "AdvancedJob", _
												   "CustomerId", _
												   "[jc].[Job]")

					If criteria.Value.HasValue Then
						' The filter has to be appended before ORDER BY. With a date, the text
						' ends "FROM [jc].[Job] WHERE LastModifiedOn >= @LastRetrievalDate ORDER
						' BY Code ASC", and the date travels as a parameter.
						cm.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", _
														"LastModifiedOn")
						cm.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
					End If

					cm.CommandText &= String.Format(" ORDER BY {0} ASC", _
													"Code")

					'Get all objects.
					Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
						While dr.Read
							' Rows sorted by code are added after the "(None)" entry, which
							' therefore stays first.
							Add(JobLookupInfo.GetObject(dr))
						End While
					End Using

				End Using
			End Using

			' Relocks the list and turns change events back on after the load.
			IsReadOnly = True
			RaiseListChangedEvents = True

		End Sub

	End Class

End Namespace
