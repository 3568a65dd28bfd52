' Supplies staff type lookup items, and the list that fills them, for report filter combo boxes.
' The list's fetch adds a '(None)' item from NewObject and then reads the staff type table. It
' builds one StaffTypeLookupInfo per row through GetObject, which has the CSLA data portal call
' Child_Fetch. Editing and change events are switched on only for the fill and restored when the
' reader is done.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Reporting.JobCosting

	<Serializable()> _
	Public NotInheritable Class StaffTypeLookupInfo
		Inherits CalvefenReadOnlyBase(Of StaffTypeLookupInfo)
		Implements IComboCheckedList

#Region " Business Methods "

		Private _Id As Integer
		Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
			Get
				Return _Id
			End Get
		End Property

		Private _Code As String
		Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
			Get
				Return _Code
			End Get
		End Property

		Private _Description As String
		Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
			Get
				Return _Description
			End Get
		End Property

		Private _Active As Boolean
		Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
			Get
				Return _Active
			End Get
		End Property

#End Region

#Region " Factory Methods "

		Private Sub New()
			' require use of factory methods
		End Sub

		''' <summary>
		''' Placeholder entry with Id -1 and '(None)' as code and description; it is active, and the
		''' list fetch adds it before any fetched row.
		''' </summary>
		Friend Shared Function NewObject() As StaffTypeLookupInfo

			Dim info As New StaffTypeLookupInfo
			info._Id = -1
			info._Code = "(None)"
			info._Description = "(None)"
			info._Active = True

			' Return the new object to the caller
			Return info

		End Function

		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StaffTypeLookupInfo

			' FetchChild creates the item and runs Child_Fetch on the reader's current record, so
			' the caller must already have called Read.
			Return Csla.DataPortal.FetchChild(Of StaffTypeLookupInfo)(dr)

		End Function

#End Region

#Region " Data Access "

		Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

			With edr
				' Columns are read by name, so their order in the SELECT list is free to change.
				_Id = .GetInteger("StaffTypeId")
				_Code = .GetString("Code")
				_Description = .GetString("Description")
				_Active = .GetBoolean("IsActive")
			End With

		End Sub

#End Region

	End Class

	<Serializable()> _
	Public NotInheritable Class StaffTypeLookupInfoList
		Inherits CalvefenReadOnlyListBase(Of StaffTypeLookupInfoList, StaffTypeLookupInfo)

#Region " Factory Methods "

		Private Sub New()
			' require use of factory methods
		End Sub

#End Region

#Region " Data Access "

		''' <summary>
		''' Without criteria, the fetch reads every staff type by passing a Nothing date.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch()
			DataPortal_Fetch(New Csla.SingleCriteria(Of StaffTypeLookupInfoList, Nullable(Of DateTime))(Nothing))
		End Sub

		Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of StaffTypeLookupInfoList, Nullable(Of DateTime)))

			' The list is made writable and silent so items can be added; both flags are set back
			' after the using blocks close.
			IsReadOnly = False
			RaiseListChangedEvents = False
			Add(StaffTypeLookupInfo.NewObject) 'Add a blank option

			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd = cm.Connection.CreateCommand
					cmd.CommandType = CommandType.Text
					cmd.CommandText = String.Format("SELECT {0},{1},
                              {2}, {3} FROM {4}",
						"StaffTypeId",
						"Code",
						"Description",
						 "IsActive",
						"[cm].[StaffType]")

					' A supplied date limits the query to rows changed on or after it. For
					' example, a date one day back returns only the types touched since then. The
					' date travels as a parameter, not as text.
					If criteria.Value IsNot Nothing Then
						cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
						cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
					End If

					Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						' Each row read becomes one item; when there are no rows, the list ends
						' with just the placeholder.
						While dr.Read()
							Add(StaffTypeLookupInfo.GetObject(dr))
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
