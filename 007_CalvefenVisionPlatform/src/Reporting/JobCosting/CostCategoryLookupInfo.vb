' Holds one read-only cost category row for report lookup lists and checked combo boxes. Code in
' the same assembly builds it through GetObject from a reader already positioned on a row. The
' CSLA data portal creates the instance and runs Child_Fetch to copy the columns in. The private
' constructor leaves no other way to create one.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.JobCosting

	<Serializable()> _
	Public NotInheritable Class CostCategoryLookupInfo
		Inherits CalvefenReadOnlyBase(Of CostCategoryLookupInfo)
		Implements IComboCheckedList

#Region " Properties and Methods "

		Private _Id As Integer
		Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
			Get
				Return _Id
			End Get
		End Property

		Private _code As String
		Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
			Get
				Return _code
			End Get
		End Property

		Private _description As String
		Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
			Get
				Return _description
			End Get
		End Property

		Private _BaseCategoryTypeProperty As BaseCostCategory
		Public ReadOnly Property BaseCategoryType() As BaseCostCategory
			Get
				Return _BaseCategoryTypeProperty
			End Get
		End Property

		Private _active As Boolean
		Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
			Get
				Return _active
			End Get
		End Property
#End Region

#Region " Factory Methods "

		Private Sub New()
		End Sub

		''' <summary>
		''' Returns a CostCategoryLookupInfo object loaded with data from the data reader object provided.
		''' </summary>
		''' <param name="dr">Object of type ExtendedSafeDataReader</param>
		''' <returns>CostCategoryLookupInfo</returns>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CostCategoryLookupInfo

			' FetchChild creates the object and runs Child_Fetch with this reader; nothing here
			' calls Read, so the caller must have moved the reader onto a row first.
			Return Csla.DataPortal.FetchChild(Of CostCategoryLookupInfo)(dr)

		End Function

#End Region

#Region " Data Access "

		Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
			With dr
				' Each field is read by column name, so the column order of the caller's query
				' does not matter.
				_Id = .GetInteger("CostCategoryId")
				_code = .GetString("Code")
				_description = .GetString("Description")
				_active = .GetBoolean("IsActive")
				' The stored base type id is cast to the BaseCostCategory enum, so the values in
				' that column must match the enum's members.
				_BaseCategoryTypeProperty = .GetEnum(Of BaseCostCategory)("CostCategoryBaseTypeId")
			End With
		End Sub

#End Region

	End Class

End Namespace
