Imports System.Windows
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions


Namespace Export

	''' <summary>
	''' Contains a friendly name, the list of export properties
	''' and the import class associated with this export
	''' </summary>
	<Serializable()>
	Public MustInherit Class ExportBase

		''' <summary>
		''' Validates if the current security principal has access to any
		''' of the Export objects
		''' </summary>
		''' <returns>True if one found with authorization, False otherwise</returns>
        Public Shared Function CanAccess() As Boolean

            ' The query is deferred, so every enumeration reflects over the assembly again and
            ' creates fresh instances. Sealed subclasses, the generic CalvefenExportBase and types
            ' without a parameterless constructor are skipped.
            Static _collection As IEnumerable(Of ExportBase) =
            From t In Reflection.Assembly.GetExecutingAssembly.GetValidTypes()
            Where t.IsSubclassOf(GetType(ExportBase)) AndAlso Not t.IsSealed AndAlso Not _
            t.Name.Contains("CalvefenExportBase") AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing
            Select TryCast(Activator.CreateInstance(t), ExportBase)

            Dim anyAccessible As IEnumerable(Of ExportBase) =
                From exportBase In _collection
                Where exportBase.CanAccessView

            ' True as soon as one export grants view access; False when none is found.
            Return anyAccessible.Any

		End Function

		''' <summary>
		''' Retrieves a full collection of Export to be used on
		''' an Itemscontrol (ex: ItemsControlView)
		''' </summary>
		Public Shared Function GetExportFromItems() As IEnumerable(Of ExportBase)
			' Same discovery rule as CanAccess, so both agree on which exports exist.
			Static _collection As IEnumerable(Of ExportBase) =
			From t In Reflection.Assembly.GetExecutingAssembly.GetValidTypes()
			Where t.IsSubclassOf(GetType(ExportBase)) AndAlso Not t.IsSealed AndAlso Not _
			t.Name.Contains("CalvefenExportBase") AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing
			Select TryCast(Activator.CreateInstance(t), ExportBase)

			' Access is checked on every call, so a change of principal shows up here.
			Return (From exportBase In _collection
				Where exportBase.CanAccessView
				Order By exportBase.DisplayName).AsEnumerable

		End Function

        ''' <summary>
        ''' Gets the importbase class associated with this Export
        ''' </summary>
        Public Overridable ReadOnly Property ImportClass As Import.ImportBase
            Get
                ' Nothing means this export has no matching import.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the Export IEnumerable that will be used for the export process
        ''' </summary>
        Public MustOverride ReadOnly Property ExportData As IEnumerable

		''' <summary>
		''' Gets the list of available Export columns
		''' </summary>
		Public MustOverride ReadOnly Property ExportProperties As List(Of String)


		Public Overridable ReadOnly Property DisplayName As String
			Get
				' A type named ItemExportBase gives "Item" before the friendly-name conversion;
				' other names pass through whole.
				Return Me.GetType.Name.Replace("ExportBase", "").ToFriendlyName()
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return Me.DisplayName
		End Function

		''' <summary>
		''' Checks if the current Export has view access
		''' </summary>
		Public Overridable ReadOnly Property CanAccessView As Boolean
			Get
				Return True
			End Get
		End Property

	End Class

	<Serializable()>
	Public Class CalvefenExportBase(Of T As CalvefenReadOnlyListBase(Of T, C), C As CalvefenReadOnlyBase(Of C))
		Inherits ExportBase

		Protected _ExportProperties As List(Of String) = Nothing
		Public Overrides ReadOnly Property ExportData As IEnumerable
			Get
				Return CalvefenReadOnlyListBase(Of T, C).GetList()
			End Get
		End Property

		''' <summary>
		''' Gets the list of Export object properties, this routine examines the C type
		''' This type should be an ObjectInfo (ItemExportInfo..)
		''' </summary>
		Public Overrides ReadOnly Property ExportProperties As List(Of String)
			Get

				' An empty result is never cached, so it is rebuilt on the next read.
				If _ExportProperties Is Nothing Then

					Dim _properties As New List(Of String)
					For Each _prop In GetType(C).GetProperties

						' A custom-fields property is replaced by its extended property names and
						' is not listed itself.
						If _prop.PropertyType Is GetType(ICustomFields) Then

							'll cache the data just to save (some) time
							Dim _attributes = _prop.GetCustomAttributes(GetType(Core.ExtendedProperties.ExtendedPropertyObjectAttribute), False)
							For Each _attrib As Core.ExtendedProperties.ExtendedPropertyObjectAttribute In _attributes

								' Only active fields become columns: the info rows' custom fields hold active fields only.
								For Each _exProperty In Core.ExtendedProperties.ExtendedPropertyList.GetList(_attrib.ObjectType, 0).Where(Function(e) e.Active)
									_properties.Add(_exProperty.Name)
								Next

							Next
						Else
							' Busy flags and the key are left out of the export columns.
							If Not _prop.Name.Equals(True) AndAlso _
								Not _prop.Name.Equals("IsBusy") AndAlso _
								Not _prop.Name.Equals("IsSelfBusy") AndAlso _
								Not _prop.Name.Equals("Id") Then
								_properties.Add(_prop.Name)
							End If
						End If

					Next


					'This guard is meant to cache the value, until database change :)
					If _properties.Count > 0 Then
						_ExportProperties = _properties
					End If

				End If

				Return _ExportProperties
			End Get
		End Property

		Public Overrides ReadOnly Property CanAccessView As Boolean
			Get
				Dim _cp As Security.Principal = Vision.Platform.Security.Principal.CurrentPrincipal()
				' Authorization is keyed on the concrete type's full name, so each export subclass
				' is granted separately.
				Return _cp.CanAccessObject(Me.GetType.FullName)
			End Get
		End Property

	End Class

End Namespace
