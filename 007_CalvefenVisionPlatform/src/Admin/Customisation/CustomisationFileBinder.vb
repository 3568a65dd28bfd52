Namespace Admin.Customisation

    ''' <summary>
    ''' Binds only the types a customisation file holds: the customisation class being loaded, the
    ''' field, broken rule and undo storage it carries, their collections, enums and primitives.
    ''' Any other type in the file is refused with a SerializationException.
    ''' </summary>
    Friend NotInheritable Class CustomisationFileBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Private Shared ReadOnly _AllowedTypes As Type() = {GetType(Object), GetType(String), GetType(Type), Type.GetType("System.UnitySerializationHolder"),
                                                          GetType(Csla.Core.FieldManager.FieldDataManager), GetType(Csla.Core.FieldManager.FieldData),
                                                          GetType(Csla.Validation.BrokenRulesCollection), GetType(Csla.Validation.BrokenRule)}

        Private Shared ReadOnly _AllowedGenericTypes As Type() = {GetType(List(Of )), GetType(IList(Of )), GetType(Stack(Of )), GetType(Dictionary(Of ,)),
                                                                 GetType(KeyValuePair(Of ,)), GetType(Tuple(Of ,)), GetType(Nullable(Of )),
                                                                 Type.GetType("System.Collections.Generic.GenericEqualityComparer`1")}

        Private ReadOnly _LoadedType As Type

        Public Sub New(loadedType As Type)
            _LoadedType = loadedType
        End Sub

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim boundType As Type = Type.GetType(String.Format("{0}, {1}", typeName, assemblyName), False)
            If boundType Is Nothing OrElse Not IsAllowed(boundType) Then
                Throw New System.Runtime.Serialization.SerializationException(String.Format("A {0} file can not hold the type {1}.", _LoadedType.Name, typeName))
            End If
            Return boundType
        End Function

        Private Function IsAllowed(value As Type) As Boolean
            If value.IsArray Then Return IsAllowed(value.GetElementType())
            If value.IsGenericType Then
                Return _AllowedGenericTypes.Contains(value.GetGenericTypeDefinition()) AndAlso value.GetGenericArguments().All(AddressOf IsAllowed)
            End If
            Return value Is _LoadedType OrElse value.IsPrimitive OrElse value.IsEnum OrElse _AllowedTypes.Contains(value)
        End Function

    End Class

End Namespace
