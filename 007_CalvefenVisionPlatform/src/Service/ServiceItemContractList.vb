' Holds the editable ServiceItemContract children of one ServiceItem and saves them with that
' item's id as the parent key. A list is created empty when the service item id is below 1, and
' otherwise loaded from the table ordered by start date and then end date. AddRange turns the
' contracts of a service model into new child items.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Service

	<Serializable()> _
	Public NotInheritable Class ServiceItemContractList
		Inherits CalvefenBusinessListBase(Of ServiceItemContractList, ServiceItemContract)

#Region " Business Methods "

		''' <summary>
		''' Get the root parent which is a ServiceItem
		''' </summary>
		Friend ReadOnly Property RootParent As ServiceItem
			Get
				Return TryCast(Me.Parent, ServiceItem)
			End Get
		End Property

		''' <summary>
		''' Adds a new item
		''' </summary>
		Protected Overrides Function AddNewCore() As Object
			' Used by bound UI to add a row. The new item comes with Child_Create's defaults, and
			' no contract is set yet.
			Dim ServiceItemContract As ServiceItemContract = ServiceItemContract.GetObject()
			Me.Add(ServiceItemContract)
			Return ServiceItemContract
		End Function

		''' <summary>
		''' Adds a range of service model contracts
		''' </summary>
		Friend Sub AddRange(ByVal source As ServiceModelContractDetailInfoList)
			With Me
				' Change events are turned off during the bulk add, and the earlier setting is
				' restored in Finally even if an add throws. Only active contracts become items,
				' each with default dates.
				Dim state As Boolean = .RaiseListChangedEvents
				Try
					.RaiseListChangedEvents = False
					For Each smc As ServiceModelContractDetailInfo In source
						If smc.Contract.Active Then
							Dim sic As ServiceItemContract = ServiceItemContract.GetObject()
							sic.Contract = smc.Contract.Id
							.Add(sic)
						End If
					Next
				Finally
					.RaiseListChangedEvents = state
				End Try
			End With
		End Sub

#End Region

#Region " Factory Methods "

		Private Sub New()
			' require use of factory methods 
		End Sub

		Friend Shared Function GetList(ByVal ServiceItemId As Integer) As ServiceItemContractList
			' An id of 0 or below means the parent is not yet stored, so an empty list is created
			' instead of querying.
			If (ServiceItemId < 1) Then
				Return DataPortal.CreateChild(Of ServiceItemContractList)()
			Else
				Return DataPortal.FetchChild(Of ServiceItemContractList)(ServiceItemId)
			End If
		End Function

		Friend Shared Function NewList() As ServiceItemContractList
			Return DataPortal.CreateChild(Of ServiceItemContractList)()
		End Function

#End Region

#Region " Data Access "

		''' <summary>
		''' Empty item
		''' </summary>
		Private Overloads Sub Child_Create()
			MyBase.Child_Create()
		End Sub

		Private Overloads Sub Child_Fetch(ByVal ServiceItemId As Integer)

			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.Text
					cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id 
                              ORDER BY {2} ASC, 
                                       {3} ASC", _
                              "[sv].[ServiceItemContract]", _
                              "ServiceItemId", _
                              "StartDate", _
                              "EndDate")
					cmd.Parameters.AddWithValue("@Id", ServiceItemId)
					Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						While edr.Read()
							Me.Add(ServiceItemContract.GetObject(edr))
						End While
					End Using
				End Using
			End Using
		End Sub

		''' <summary>
		''' Update item
		''' </summary>
		Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
			' Expects the owning ServiceItem as the first parameter. Its Id is passed down, so
			' each child's insert or update receives it as the parent id.
			MyBase.Child_Update(DirectCast(parameters(0), ServiceItem).Id)
		End Sub

#End Region

	End Class

End Namespace
