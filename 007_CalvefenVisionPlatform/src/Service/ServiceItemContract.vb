' Models the contracts attached to a service item as CSLA objects: an editable child, a read-only
' detail view, and a read-only list of those views. The editable child is built either by
' Child_Create, which fills in default dates from the system date, or by Child_Fetch from one data
' reader row. It is saved through a merge stored procedure that hands back the stored id, and it
' is deleted through a delete procedure. Its validation rules check the order of the dates,
' compare the dates with the system date, and test the chosen contract's cached details. Those
' details are reloaded whenever the Contract id changes. The read-only list selects every row for
' one service item and builds one detail view per row.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Namespace Service

	<Serializable()>
	Public NotInheritable Class ServiceItemContract
		Inherits CalvefenGeneralBusinessBase(Of ServiceItemContract)
		Implements ICloneAsNew

#Region " Business Methods "

#Region " Properties & Methods "

#Region " Field Declarations "

		''' <summary>
		''' Id has no setter. It comes from GetNextId for new objects and is replaced by the value
		''' the merge procedure returns on save.
		''' </summary>
		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
		Private Shared ReadOnly _ContractProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Contract)
		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)


#End Region

		''' <summary>
		''' Gets the Id of this object
		''' </summary>
		''' <value>Integer</value>
		Public Overrides ReadOnly Property Id As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		''' <summary>
		''' The ContractId of the wanted contract
		''' </summary>
		''' <value>Integer</value>
		<Required()>
		Public Property Contract As Integer
			Get
				Return GetProperty(_ContractProperty)
			End Get
			Set(ByVal value As Integer)
				SetProperty(_ContractProperty, value)
			End Set
		End Property

		''' <summary>
		''' Start Date
		''' </summary>
		''' <value>Date</value>
		<Required()>
		Public Property StartDate As Date
			Get
				Return GetProperty(_StartDateProperty)
			End Get
			Set(ByVal value As Date)
				SetProperty(_StartDateProperty, value)
			End Set
		End Property

		''' <summary>
		''' End Date
		''' </summary>
		<Required()>
		Public Property EndDate As Date
			Get
				Return GetProperty(_EndDateProperty)
			End Get
			Set(ByVal value As Date)
				SetProperty(_EndDateProperty, value)
			End Set
		End Property

		''' <summary>
		''' Here for validation
		''' </summary>
		Private ReadOnly Property ContractDetails As ContractDetailInfo
			Get
				' Loads the contract details from DetailInfoCache on first use, and again whenever
				' the Contract id has moved away from the loaded details. For example, changing
				' Contract from 5 to 7 leaves details with Id 5 in place, so the cache is asked
				' for 7.
				If Not FieldManager.FieldExists(_ContractDetailsProperty) _
					OrElse ReadProperty(_ContractDetailsProperty).Id <> Contract Then
					LoadProperty(_ContractDetailsProperty, DetailInfoCache.GetCache().GetObject(Of ContractDetailInfo)(Me.Contract))
				End If
				Return GetProperty(_ContractDetailsProperty)
			End Get
		End Property
		''' <summary>
		''' Holds the ContractDetailInfo read by ValidContract; it is filled only by the
		''' ContractDetails getter.
		''' </summary>
		Private Shared ReadOnly _ContractDetailsProperty As PropertyInfo(Of ContractDetailInfo) = RegisterProperty(Of ContractDetailInfo)(Function(c) c.ContractDetails)

#End Region

		''' <summary>
		''' Clones this object from the original item and all details
		''' </summary>
		Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

			' MarkNew makes the next save take the insert path. A fresh id from GetNextId replaces
			' the id copied from the source item, so the copy does not carry the original's key.
			MarkNew()
			LoadProperty(_IdProperty, GetNextId())

			' Unlike Child_Create, this uses Date.Today rather than the system date. Contract
			' keeps the source item's value.
			LoadProperty(_StartDateProperty, Date.Today)
			LoadProperty(_EndDateProperty, Date.Today.AddYears(1))
		End Sub


		''' <summary>
		''' Has this property got write access
		''' </summary>
		''' <param name="propertyName">the property name</param>
		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
			Return MyBase.CanWriteProperty(propertyName)
		End Function

#End Region

#Region " Validation Rules "

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()
			' Priority 0 rules run before the priority 1 date checks.
			ValidationRules.AddRule(Of ServiceItemContract)(AddressOf ValidContract, _ContractProperty, 0)
			ValidationRules.AddRule(Of ServiceItemContract)(AddressOf ValidateStartEndDates, _EndDateProperty, 0)
			ValidationRules.AddRule(Of ServiceItemContract)(AddressOf CheckStartEndDates, _StartDateProperty, 1)
			ValidationRules.AddRule(Of ServiceItemContract)(AddressOf CheckStartEndDates, _EndDateProperty, 1)
			' The True makes the link two-way, so changing either date rechecks the other. Both
			' dates are also linked to Contract, because ValidContract compares them with the
			' contract's own dates.
			ValidationRules.AddDependentProperty(_StartDateProperty, _EndDateProperty, True)
			ValidationRules.AddDependentProperty(_EndDateProperty, _ContractProperty)
			ValidationRules.AddDependentProperty(_StartDateProperty, _ContractProperty)
		End Sub

		Private Shared Function ValidateStartEndDates(ByVal target As ServiceItemContract, ByVal e As RuleArgs) As Boolean
			' Equal dates pass: a start and an end both on 1 March is valid.
			If (target.EndDate < target.StartDate) Then
				e.Description = "End date must be greater than or equal to the start date"
				Return False
			End If
			Return True
		End Function

		''' <summary>
		''' Make sure that the start date or end date is not before/after system date passed
		''' </summary>
		Private Shared Function CheckStartEndDates(ByVal target As ServiceItemContract, ByVal e As RuleArgs) As Boolean
			' This one rule is attached to both date properties, so PropertyName decides which
			' check applies. Its failures use Information severity, so they show a message but do
			' not make the object invalid.
			If e.PropertyName.Equals(_StartDateProperty.Name) AndAlso (target.StartDate > UserDefaultManager.GetManager.CM.SystemDate) Then
				e.Description = "Start Date is greater than the current system Date"
				e.Severity = RuleSeverity.Information
				Return False

			ElseIf e.PropertyName.Equals(_EndDateProperty.Name) AndAlso (target.EndDate < UserDefaultManager.GetManager().CM.SystemDate) Then
				e.Description = "End Date is less than the current system Date"
				e.Severity = RuleSeverity.Information
				Return False

			End If
			Return True
		End Function

		Private Shared Function ValidContract(ByVal target As ServiceItemContract, ByVal e As RuleArgs) As Boolean
			' The checks run in order and the first failure returns, so only one contract message
			' is reported at a time. This first check keeps the default Error severity, while the
			' later ones lower it to Warning or Information.
			If Not target.ContractDetails.IsValid Then
				e.Description = "Contract is invalid."
				Return False
			End If

			If Not target.ContractDetails.Active Then
				e.Severity = RuleSeverity.Warning
				e.Description = "Contract is inactive."
				Return False
			End If

			' Example: if the contract ends on 31 December and this item ends on 1 January of the
			' next year, the item outlasts the contract and an Information message is raised.
			If target.ContractDetails.EndDate.HasValue Then
				If target.EndDate > target.ContractDetails.EndDate.Value Then
					e.Severity = RuleSeverity.Information
					e.Description = "Contract end date is less than the end date."
					Return False
				End If
			End If

			If target.ContractDetails.StartDate.HasValue Then
				If target.StartDate < target.ContractDetails.StartDate.Value Then
					e.Severity = RuleSeverity.Information
					e.Description = "Contract start date is greater than the start date."
					Return False
				End If
			End If

			' Each contract-date check is skipped when the contract has no date on that side. A
			' contract whose end date is before the system date, or whose start date is after it,
			' gets a Warning.
			If target.ContractDetails.EndDate.HasValue Then
				If target.ContractDetails.EndDate.Value < UserDefaultManager.GetManager.CM.SystemDate Then
					e.Severity = RuleSeverity.Warning
					e.Description = "Contract has passed it's expiry date."
					Return False
				End If
			End If

			If target.ContractDetails.StartDate.HasValue Then
				If target.ContractDetails.StartDate.Value > UserDefaultManager.GetManager.CM.SystemDate Then
					e.Severity = RuleSeverity.Warning
					e.Description = "Contract has not reached it's commencement date."
					Return False
				End If
			End If

			Return True
		End Function

#End Region

#Region " Factory Methods "

		''' <summary>
		''' The private constructor makes callers use the factory methods. DisableIEditableObject is
		''' set here so that IEditableObject calls from bound UI are ignored.
		''' </summary>
		Private Sub New()
			' require use of factory methods 
			DisableIEditableObject = True
		End Sub

		''' <summary>
		''' Reads only the reader's current row; the caller owns the reader and moves it forward.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemContract
			Return DataPortal.FetchChild(Of ServiceItemContract)(dr)
		End Function

		Friend Shared Function GetObject() As ServiceItemContract
			Return DataPortal.CreateChild(Of ServiceItemContract)()
		End Function

#End Region

#Region " Data Access "

		''' <summary>
		''' Creates new object
		''' </summary>
		Private Overloads Sub Child_Create()
			' New items get an id from GetNextId and a one-year span starting at the system date.
			' Contract stays 0 until it is set, so ValidContract will look up contract 0 until
			' then.
			LoadProperty(_IdProperty, GetNextId)
			LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
			LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(1))
			MyBase.Child_Create()

		End Sub

		''' <summary>
		''' Loads the object
		''' </summary>
		Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
			With edr
				LoadProperty(_IdProperty, .GetInteger("ServiceItemContractId"))
				LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
				LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
				LoadProperty(_ContractProperty, .GetInteger("ContractId"))
				' LoadProperty does not run rules, so CheckRules is needed to surface broken rules
				' on fetched rows straight away.
				CheckRules()
			End With
		End Sub

		''' <summary>
		''' Inserts the object
		''' </summary>
		Private Overloads Sub Child_Insert(parentId As Integer)
			' Insert and update share one merge path; the procedure receives the current Id either
			' way.
			DoInsertUpdate(parentId)
		End Sub

		''' <summary>
		''' Updates the object
		''' </summary>
		Private Overloads Sub Child_Update(parentId As Integer)
			DoInsertUpdate(parentId)
		End Sub

		''' <summary>
		''' Deletes the object
		''' </summary>
		Private Overloads Sub Child_DeleteSelf(ParentId As Integer)
			' Deletes by ServiceItemContractId alone.
			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[sv].[deleteServiceItemContract]"
					cmd.Parameters.AddWithValue("@ServiceItemContractId", ReadProperty(_IdProperty))
					cmd.ExecuteNonQuery()
				End Using
			End Using
		End Sub

		''' <summary>
		''' Merges data
		''' </summary>
		Private Sub DoInsertUpdate(ParentId As Integer)

			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[sv].[mergeServiceItemContract]"
					' The id goes in as input-output so the procedure can return the stored id;
					' that value is read back after ExecuteNonQuery.
					Dim p = New SqlParameter("@ServiceItemContractId", SqlDbType.Int)
					p.Direction = ParameterDirection.InputOutput
					p.Value = Me.Id
					' Lets the property getters below read values without authorization checks
					' while the object is being saved.
					Using BypassPropertyChecks
						With cmd
							.Parameters.Add(p)
							.Parameters.AddWithValue("@ServiceItemId", ParentId)
							.Parameters.AddWithValue("@StartDate", Me.StartDate)
							.Parameters.AddWithValue("@EndDate", Me.EndDate)
							.Parameters.AddWithValue("@ContractId", Me.Contract)

							.ExecuteNonQuery()
							' Overwrites the id with the one the procedure returned, so a new
							' item's GetNextId value is replaced by its stored key.
							LoadProperty(_IdProperty, Convert.ToInt32(p.Value))
						End With
					End Using
				End Using
			End Using
		End Sub

#End Region

	End Class

	<Serializable()>
	Public NotInheritable Class ServiceItemContractDetailInfo
		Inherits CalvefenReadOnlyBase(Of ServiceItemContractDetailInfo)

#Region " Business Methods "

#Region " Properties & Methods "

#Region " Field Declarations "

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
		Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
		''' <summary>
		''' Unlike the other fields, the contract id is a plain field, not a managed property. The
		''' Contract property resolves it through DetailInfoCache on every read.
		''' </summary>
		Private _ContractId As Integer
		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

#End Region

		''' <summary>
		''' Gets the Id of this object
		''' </summary>
		''' <value>Integer</value>
		Public Overrides ReadOnly Property Id As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		''' <summary>
		'''Gets the Id of the Service Item this belongs to
		''' </summary>
		Private ReadOnly Property ServiceItemId As Integer
			Get
				Return GetProperty(_ServiceItemIdProperty)
			End Get
		End Property

		''' <summary>
		''' The contract
		''' </summary>
		''' <value>ContractDetailInfo</value>
		Public ReadOnly Property Contract As ContractDetailInfo
			Get
				Return DetailInfoCache.GetCache().GetObject(Of ContractDetailInfo)(_ContractId)
			End Get
		End Property

		''' <summary>
		''' Start Date
		''' </summary>
		''' <value>Date</value>
		Public ReadOnly Property StartDate As Date
			Get
				Return GetProperty(_StartDateProperty)
			End Get
		End Property

		''' <summary>
		''' End Date
		''' </summary>
		Public ReadOnly Property EndDate As Date
			Get
				Return GetProperty(_EndDateProperty)
			End Get
		End Property

#End Region

#End Region

#Region " Factory Methods "

		Private Sub New()
			' require use of factory methods 
		End Sub

		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemContractDetailInfo
			Return DataPortal.FetchChild(Of ServiceItemContractDetailInfo)(dr)
		End Function

#End Region

#Region " Data Access "

		''' <summary>
		''' Loads the object
		''' </summary>
		Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
			With edr
				LoadProperty(_IdProperty, .GetInteger("ServiceItemContractId"))
				LoadProperty(_ServiceItemIdProperty, .GetInteger("ServiceItemId"))
				' Only the id is kept; the ContractDetailInfo is looked up lazily by the Contract
				' property.
				_ContractId = .GetInteger("ContractId")
				LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
				LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
			End With
		End Sub

#End Region

	End Class

	<Serializable()>
	Public NotInheritable Class ServiceItemContractDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemContractDetailInfoList, ServiceItemContractDetailInfo)

#Region " Business Methods "

		Public Sub New()


		End Sub

#End Region

#Region " Factory Methods "

		Friend Shared Function GetList(ByVal ServiceItemId As Integer) As ServiceItemContractDetailInfoList
			Return DataPortal.FetchChild(Of ServiceItemContractDetailInfoList)(ServiceItemId)
		End Function

#End Region

#Region " Data Access "

		Private Sub Child_Fetch(ByVal ServiceItemId As Integer)

			' The list is made writable so Add works during the load, and change events are muted.
			' Both are restored at the end, leaving the list read-only.
			IsReadOnly = False
			RaiseListChangedEvents = False

			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.Text
					' The table and column names are fixed text; the service item id is passed as
					' a parameter. Rows come back in no set order.
					cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[sv].[ServiceItemContract]", "ServiceItemId")
					cmd.Parameters.AddWithValue("@Id", ServiceItemId)
					Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						While edr.Read()
							Me.Add(ServiceItemContractDetailInfo.GetObject(edr))
						End While
					End Using
				End Using
			End Using

			IsReadOnly = True
			RaiseListChangedEvents = True
		End Sub

#End Region

	End Class

End Namespace
