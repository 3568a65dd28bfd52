' Exposes extended property lists as individual properties to anything that reads a type's
' properties through TypeDescriptor. The generic provider wraps the provider already registered
' for T and hands back a CalvefenTypeDescriptor around the base descriptor. GetProperties then
' walks the base properties. It swaps each marked list property for one descriptor per active
' extended property and passes every other property through unchanged.
Imports System.ComponentModel

Namespace Core

   Public Class CalvefenTypeDescriptionProvider(Of T)
      Inherits TypeDescriptionProvider

      Public Sub New()
         ' Takes the provider currently registered for T as parent, so anything not replaced here
         ' still comes from the earlier lookup.
         MyBase.New(TypeDescriptor.GetProvider(GetType(T)))
      End Sub

      Public Overrides Function GetTypeDescriptor(objectType As System.Type, instance As Object) As System.ComponentModel.ICustomTypeDescriptor
         ' objectType is passed along so the generated extended descriptors know which component
         ' type they describe.
         Return New CalvefenTypeDescriptor(MyBase.GetTypeDescriptor(objectType, instance), objectType)
      End Function

   End Class

   Public Class CalvefenTypeDescriptor
      Inherits CustomTypeDescriptor

      Private componentType As Type

      Public Sub New(ByVal parent As ICustomTypeDescriptor, ByVal componentType As Type)
         MyBase.New(parent)
         Me.componentType = componentType
      End Sub

      Public Overrides Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection
         Dim propertyCollection As New List(Of PropertyDescriptor)

         For Each currentPropertyDescriptor As PropertyDescriptor In MyBase.GetProperties

            ' A property is a candidate only when its declared type is one of these two exact
            ' types; derived types do not match.
            If currentPropertyDescriptor.PropertyType Is GetType(Core.ExtendedProperties.ExtendedPropertyList) _
               Or currentPropertyDescriptor.PropertyType Is GetType(Common.Enquiry.ICustomFields) Then

               Dim extendedProperty As ExtendedProperties.ExtendedPropertyObjectAttribute _
                  = CType(currentPropertyDescriptor.Attributes(GetType(ExtendedProperties.ExtendedPropertyObjectAttribute)), ExtendedProperties.ExtendedPropertyObjectAttribute)

               ' Without the attribute or with a blank ObjectType, the property falls through and
               ' is kept as an ordinary property.
               If extendedProperty IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(extendedProperty.ObjectType) Then

                  For Each currentExtendedProperty In Core.ExtendedProperties.ExtendedPropertyList.GetList(extendedProperty.ObjectType, 0)
                     If currentExtendedProperty.Active Then
                        propertyCollection.Add(New Core.ExtendedProperties.ExtendedPropertyDescriptor(currentExtendedProperty, componentType))
                     End If
                  Next

                  ' Skips adding the container property itself. For example, a list with three
                  ' entries of which two are active yields two descriptors and no list property.
                  Continue For

               End If

            End If

            propertyCollection.Add(currentPropertyDescriptor)

         Next

         Return New System.ComponentModel.PropertyDescriptorCollection(propertyCollection.ToArray())

      End Function

   End Class

End Namespace
