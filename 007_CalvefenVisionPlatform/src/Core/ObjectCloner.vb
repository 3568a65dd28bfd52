' Resets a CSLA business object graph in place so it can be saved as new, calling
' ICloneAsNew.CloneAsNew on the root, on its collection-typed fields, and recursively on child
' objects and collection items. The field manager is read through reflection because it is not
' public. Clone delegates to CSLA's own cloner.
Imports Csla.Core
Imports Csla.Core.FieldManager

Namespace Core
  Public Class ObjectCloner

    Public Shared Function CloneAsNew(Of T As Csla.Core.BusinessBase)(ByVal sourceObject As T) As T

      Dim _FieldManager As FieldDataManager = DirectCast(sourceObject.GetType().GetProperty("FieldManager", Reflection.BindingFlags.NonPublic Or _
                                  Reflection.BindingFlags.Instance).GetValue(sourceObject, Nothing), FieldDataManager)

      ' The root must implement ICloneAsNew or an ArgumentException is thrown; a root with no
      ' fields is returned untouched.
      If TypeOf sourceObject Is ICloneAsNew Then

        If _FieldManager.HasFields Then

          DirectCast(sourceObject, ICloneAsNew).CloneAsNew()

          ' Resets only fields whose declared type is both an editable collection and ICloneAsNew
          ' and whose value is set; their items are handled by the children loop below.
          For Each _propertyInfo As IPropertyInfo In _FieldManager.GetRegisteredProperties()
            If GetType(IEditableCollection).IsAssignableFrom(_propertyInfo.Type) AndAlso _
               GetType(ICloneAsNew).IsAssignableFrom(_propertyInfo.Type) AndAlso Not _FieldManager.GetFieldData(_propertyInfo) Is Nothing Then
              If Not _FieldManager.GetFieldData(_propertyInfo).Value Is Nothing Then
                DirectCast(_FieldManager.GetFieldData(_propertyInfo).Value, ICloneAsNew).CloneAsNew()
              End If
            End If
          Next

          For Each _propertyData As Object In _FieldManager.GetChildren()

            If TypeOf _propertyData Is Csla.Core.BusinessBase AndAlso _
               TypeOf _propertyData Is ICloneAsNew Then
              CloneAsNew(DirectCast(_propertyData, Csla.Core.BusinessBase))
            ElseIf TypeOf _propertyData Is Csla.Core.IEditableCollection Then
              For Each _Item In DirectCast(_propertyData, IEnumerable)
                If TypeOf _Item Is ICloneAsNew Then
                  CloneAsNew(DirectCast(_Item, Csla.Core.BusinessBase))
                End If
              Next
            End If

          Next

        End If

      Else

        Throw New ArgumentException("Unable to copy objects that do not implement the correct interface")

      End If

      ' The same instance is returned, changed in place, not a copy.
      Return sourceObject

    End Function

    Public Shared Function Clone(ByVal value As Object) As Object
      Return Csla.Core.ObjectCloner.Clone(value)
    End Function

  End Class

End Namespace
