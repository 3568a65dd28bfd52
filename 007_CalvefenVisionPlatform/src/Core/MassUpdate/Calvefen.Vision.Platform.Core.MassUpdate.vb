' Defines the contracts behind a mass update wizard. The wizard offers a list of properties that
' can be changed, holds the chosen property name and its new value, and publishes filter
' definitions. It also keeps a source list of records, which BuildSourceList fills. Each source
' record has an Include flag that marks whether it takes part. The wizard also names a table, its
' id field and two last-modified fields for the records being updated.
Imports System.ComponentModel
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Utility

Namespace Core.MassUpdate

#Region " IPropertyDetail "

Public Interface IPropertyDetail

	ReadOnly Property FieldName As String
	ReadOnly Property FriendlyName As String
	ReadOnly Property ControlTypeName As String
	''' <summary>
	''' EnumValue and FilterBy are typed as System.Enum, so any enumeration can be used to identify
	''' a property and the filter it belongs to.
	''' </summary>
	ReadOnly Property EnumValue() As [Enum]
	ReadOnly Property FilterBy() As [Enum]

End Interface

#End Region

#Region " IFilterDetail "

Public Interface IFilterDetail

	ReadOnly Property FilterName As String
	ReadOnly Property ControlTypeName As String
	ReadOnly Property EditValueName As String
	ReadOnly Property EnumValue() As [Enum]

End Interface

#End Region

#Region " ISourceDetail "

''' <summary>
''' Source rows are CSLA editable business objects. Include is their only writable member, so it is
''' the one value a user changes per row.
''' </summary>
Public Interface ISourceDetail : Inherits IEditableBusinessObject

	ReadOnly Property Id As Integer
	ReadOnly Property Code As String
	ReadOnly Property Description As String
	Property Include As Boolean

End Interface

#End Region

#Region " IMassUpdateWizard "

Public Interface IMassUpdateWizard

	ReadOnly Property PropertyToChangeList() As IExtendedBindingList
	Property PropertyToChange() As String
	Property ValueToChange() As Object
	ReadOnly Property ValueToChangeOverridePropertyName() As String
	ReadOnly Property FilterList() As IExtendedBindingList
	ReadOnly Property SourceList() As IExtendedBindingList
	ReadOnly Property TableName() As String
	ReadOnly Property IdFieldName() As String
	ReadOnly Property LastModifiedOnFieldName() As String
	ReadOnly Property LastModifiedByFieldName() As String
	Sub BuildSourceList()

End Interface

#End Region

End Namespace
