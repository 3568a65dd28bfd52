' Defines the contract for objects that carry extra, user-defined properties. An owner exposes its
' property list under a parent identifier. Each item describes one property: its value, default,
' data type, choice list, tab and sort position, length and active flag.
Imports Calvefen.VISION.Platform.Utility
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient

Namespace Core.ExtendedProperties

	#Region " ExtendedPropertyType "

	''' <summary>
	''' Members have no explicit values, so they number from zero: String is 0 and Character is 7.
	''' Inserting or reordering a member shifts every later value.
	''' </summary>
	Public Enum ExtendedPropertyType
		[String]
		[Integer]
		[Date]
		[Boolean]
		[Decimal]
		Memo
		Enumeration
		Character
	End Enum

	#End Region

	#Region " IExtendedProperty "

	Public Interface IExtendedProperty

		ReadOnly Property ParentID As Integer
		ReadOnly Property ExtendedProperties As ExtendedPropertyList

	End Interface

	#End Region

	#Region " IExtendPropertyItem "

	Public Interface IExtendedPropertyItem

		ReadOnly Property Name As String
		ReadOnly Property ObjectValue As Object
		ReadOnly Property DefaultValue As Object
		ReadOnly Property Type As ExtendedPropertyType
		ReadOnly Property EnumerationValues As ExtendedPropertyValues
		ReadOnly Property TabName As String
		ReadOnly Property SortOrder As Integer
		ReadOnly Property FieldLength As Integer
		ReadOnly Property Active As Boolean

	End Interface

	#End Region

End Namespace
