' Provides staff lookup items, and the list that loads them, for report filter combo boxes.
' StaffLookupInfoList.DataPortal_Fetch first adds the '(None)' entry from NewObject and then
' queries the staff table on the platform connection. Each row becomes a StaffLookupInfo through
' GetObject, which has the data portal call Child_Fetch. The list is writable and its change
' events are muted only while it fills, and both are restored at the end.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.JobCosting

	<Serializable()> _
	Public NotInheritable Class StaffLookupInfo
		Inherits CalvefenReadOnlyBase(Of StaffLookupInfo)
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
		''' Builds the placeholder entry that the fetch puts first, with Id -1, '(None)' as both
		''' code and text, and Active set to True.
		''' </summary>
		Friend Shared Function NewObject() As StaffLookupInfo

			Dim info As New StaffLookupInfo
			info._Id = -1
			info._Code = "(None)"
			info._Description = "(None)"
			info._Active = True

			' Return the new object to the caller
			Return info

		End Function

		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StaffLookupInfo

			' The reader must already be on a row, because FetchChild runs Child_Fetch on the
			' current record without reading ahead.
			Return Csla.DataPortal.FetchChild(Of StaffLookupInfo)(dr)

		End Function

#End Region

#Region " Data Access "

		Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

			With edr
				_Id = .GetInteger("StaffId")
				_Code = .GetString("Code")
				' The shown text joins the first and last name with one space, so FirstName 'A'
				' and LastName 'B' give 'A B'; the active flag comes from JobActive.
				_Description = String.Format("{0} {1}", .GetString("FirstName"), .GetString("LastName"))
				_Active = .GetBoolean("JobActive")
			End With

		End Sub

#End Region

	End Class

	<Serializable()> _
	Public NotInheritable Class StaffLookupInfoList
		Inherits CalvefenReadOnlyListBase(Of StaffLookupInfoList, StaffLookupInfo)

#Region " Factory Methods "

		Private Sub New()
			' require use of factory methods
		End Sub

#End Region

#Region " Data Access "

		''' <summary>
		''' The parameterless fetch reads every staff row by passing criteria whose date is Nothing.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch()
			DataPortal_Fetch(New Csla.SingleCriteria(Of StaffLookupInfoList, Nullable(Of DateTime))(Nothing))
		End Sub

		Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of StaffLookupInfoList, Nullable(Of DateTime)))

			' Unlocks the read-only list and turns off per-item notifications so the placeholder
			' and rows can be added as one batch.
			IsReadOnly = False
			RaiseListChangedEvents = False
			Add(StaffLookupInfo.NewObject)

			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd = cm.Connection.CreateCommand
					cmd.CommandType = CommandType.Text
					' Child_Fetch reads columns by name, so LastName appearing before FirstName
					' here has no effect.
					cmd.CommandText = String.Format("SELECT {0},{1},{2},
                                     {3}, {4} FROM {5}",
						"StaffId",
						"Code",
						"LastName",
						"FirstName",
						"JobActive",
						"[cm].[Staff]")

					' With a date, only rows whose LastModifiedOn is on or after it are returned,
					' and the date is sent as a parameter. Without a date, the whole table is
					' read.
					If criteria.Value IsNot Nothing Then
						cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
						cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
					End If

					Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						While dr.Read()
							' With no matching rows, the list holds only the '(None)' placeholder.
							Add(StaffLookupInfo.GetObject(dr))
						End While
					End Using

				End Using
			End Using

			' Locks the list again and resumes change notifications once every row is in.
			IsReadOnly = True
			RaiseListChangedEvents = True

		End Sub

#End Region

	End Class
End Namespace
