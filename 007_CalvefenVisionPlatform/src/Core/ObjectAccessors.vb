' Reflection helpers that find types by simple name and reach members ordinary code cannot call,
' such as non-public factories, constructors, methods and properties. Type lookups scan the parent
' type's assembly and remember hits in one shared dictionary; the factory helpers use them before
' invoking the found type's static method. Every invoking helper catches the wrapper exception
' from reflection invocation and rethrows its InnerException, so callers see the target member's
' own exception. The Call helpers throw ArgumentException when no type or member matches, while
' the two type lookups return Nothing.
Imports System.Collections.Generic
Imports System.Reflection
Imports Calvefen.Vision.Platform.Extensions
Imports System.Text.RegularExpressions

Namespace Core
  Public Class ObjectAccessors

    ''' <summary>
    ''' Both type lookups share this dictionary and key format, so an entry stored by one is
    ''' returned by the other for the same assembly and child name; only hits are stored.
    ''' </summary>
    Private Shared ReadOnly _TypeCache As New Dictionary(Of String, System.Type)

    ''' <summary>
    ''' Each call returns a new empty array, for use with parameterless invocations.
    ''' </summary>
    Public Shared ReadOnly Property NoArgs() As Object()
      Get
        Return New Object() {}
      End Get
    End Property

    ''' <summary>
    ''' Pass this with NoArgs to select a parameterless overload or constructor.
    ''' </summary>
    Public Shared ReadOnly Property NoTypes() As System.Type()
      Get
        Return New System.Type() {}
      End Get
    End Property

    Private Shared Function BuildTypeCacheKey(ByVal ParentType As Type, ByVal ChildTypeName As String) As String
      ' The key is the assembly's full display name, a dot, then the child name, so the same name
      ' in different assemblies is cached separately; the parent type itself is not part of the
      ' key.
      Return String.Format("{0}.{1}", ParentType.Assembly.GetName(), ChildTypeName)
    End Function

    Public Shared Function GetChildTypeFromParentType(ByVal ParentType As System.Type, ByVal ChildTypeName As String) As System.Type

      Dim _ChildType As System.Type = Nothing

      Dim _Key As String = BuildTypeCacheKey(ParentType, ChildTypeName)

      ' A miss is not cached, so looking up a name that does not exist rescans the assembly on
      ' every call.
      If _TypeCache.ContainsKey(_Key) Then
        Return _TypeCache(_Key)
      Else

        For Each _type In GetValidTypes(ParentType.Assembly)

          ' IsSubclassOf accepts derived types at any depth but not the parent itself; the name
          ' check uses the simple name, so the first match in enumeration order wins when
          ' namespaces differ.
          If _type.IsSubclassOf(ParentType) Then
            If _type.Name = ChildTypeName Then
              _ChildType = _type
              _TypeCache.Add(_Key, _type)
              Exit For
            End If
          End If

        Next

      End If

      Return _ChildType

    End Function

    Public Shared Function GetTypeFromInterface(ByVal ParentType As System.Type, ByVal ChildTypeName As String) As System.Type

      Dim _ChildType As System.Type = Nothing

      Dim _Key As String = BuildTypeCacheKey(ParentType, ChildTypeName)

      If _TypeCache.ContainsKey(_Key) Then
        Return _TypeCache(_Key)
      Else

        For Each _type In GetValidTypes(ParentType.Assembly)

          ' Matches any type that implements an interface whose simple name equals ParentType's
          ' name, ignoring namespace.
          If _type.GetInterface(ParentType.Name) IsNot Nothing Then
            If _type.Name = ChildTypeName Then
              _ChildType = _type
              _TypeCache.Add(_Key, _type)
              Exit For
            End If
          End If

        Next
      End If

      Return _ChildType

    End Function

    Public Shared Function CallPrivateChildFactory(Of T)(ByVal ChildType As Type, ByVal MethodName As String, ByVal Parameters() As Object, _
                                                    ByVal ParameterTypes() As Type) As T

      ' Searches only non-public static methods, and ParameterTypes must match the declared
      ' parameters exactly to pick one overload.
      Dim _Method As MethodInfo = ChildType.GetMethod(MethodName, _
                                                      BindingFlags.NonPublic Or _
                                                      BindingFlags.Static, _
                                                      Nothing, ParameterTypes, Nothing)

      If _Method Is Nothing Then
        Throw New ArgumentException(String.Format("Could not create factory method for {0}", MethodName))
      End If

      Try

        ' The result is cast to T, so the factory must return something assignable to T.
        Return CType(_Method.Invoke(Nothing, Parameters), T)

      Catch ex As System.Exception
        Throw ex.InnerException
      End Try

    End Function

    Public Shared Function CallPrivateChildFactory(Of T)(ByVal ChildTypeName As String, ByVal MethodName As String, ByVal Parameters() As Object, _
                                          ByVal ParameterTypes() As Type) As T

      ' T is both the base class searched under and the return type, so the child factory's result
      ' must be assignable to T.
      Dim _ParentType As Type = GetType(T)

      Dim _ChildType As Type = GetChildTypeFromParentType(_ParentType, ChildTypeName)

      If _ChildType Is Nothing Then
        Throw New ArgumentException(String.Format("Could not find Child type {0} in assembly {1}", ChildTypeName, _ParentType.Name))
      Else
        Return CallPrivateChildFactory(Of T)(_ChildType, MethodName, Parameters, ParameterTypes)
      End If

    End Function

    ''' <summary>
    ''' Unlike the child variants, this searches T itself and includes public static methods.
    ''' </summary>
    Public Shared Function CallPrivateFactoryMethod(Of T)(ByVal MethodName As String, ByVal Parameters() As Object, ByVal ParameterTypes() As Type) As T

      ' Indentify the method using Reflection, paying careful attention to the
      ' parameters so we get the right overload
      Dim _Method As MethodInfo = GetType(T).GetMethod(MethodName, _
        BindingFlags.Public Or _
        BindingFlags.NonPublic Or _
        BindingFlags.Static, Nothing, ParameterTypes, Nothing)
      If _Method Is Nothing Then
        Throw New ArgumentException(String.Format("Could not create factory method for {0}", MethodName))
      Else
        Try
          ' Invoke the private method making sure the code has criteria to create
          ' the object
          Return CType(_Method.Invoke(Nothing, Parameters), T)
        Catch ex As System.Exception
          ' Important! invocation hides the real exception, so
          ' unravel it and throw the real thing
          Throw ex.InnerException
        End Try
      End If

    End Function

    ''' <summary>
    ''' T is expected to be the interface; the implementing type is found by name in T's assembly
    ''' and its non-public static factory is called.
    ''' </summary>
    Public Shared Function CallPrivateInterfaceFactory(Of T)(ByVal ChildTypeName As String, ByVal MethodName As String, ByVal Parameters() As Object, _
                                        ByVal ParameterTypes() As Type) As T

      Dim _ParentType As Type = GetType(T)

      Dim _ChildType As Type = GetTypeFromInterface(_ParentType, ChildTypeName)

      If _ChildType Is Nothing Then
        Throw New ArgumentException(String.Format("Could not find type {0} that implements {1}", ChildTypeName, _ParentType.Name))
      Else
        Return CallPrivateChildFactory(Of T)(_ChildType, MethodName, Parameters, ParameterTypes)
      End If

    End Function

    ''' <summary>
    ''' Matches public or non-public instance constructors by exact parameter types.
    ''' </summary>
    Public Shared Function CallPrivateConstructor(Of T)(ByVal Parameters() As Object, ByVal ParameterTypes() As Type) As T

      ' Indentify the method using Reflection, paying careful attention to the
      ' parameters so we get the right overload
      Dim _ConstructorInfo As ConstructorInfo = GetType(T).GetConstructor(BindingFlags.NonPublic Or _
                                    BindingFlags.Instance Or BindingFlags.Public, Nothing, ParameterTypes, Nothing)
      If _ConstructorInfo Is Nothing Then
        Throw New ArgumentException(String.Format("Could not construct {0}", GetType(T).Name))
      Else
        Try
          ' Invoke the private method making sure the code has criteria to create
          ' the object
          Return CType(_ConstructorInfo.Invoke(Parameters), T)
        Catch ex As System.Exception
          ' Important! invocation hides the real exception, so
          ' unravel it and throw the real thing
          Throw ex.InnerException
        End Try
      End If

    End Function

    Public Shared Function CallInstanceMethod(Of T)(ByVal MethodName As String, ByVal Instance As T, ByVal Parameters() As Object) As Object
      ' Binds by name alone against the declared type T, not the instance's runtime type, so an
      ' overloaded name raises AmbiguousMatchException and members declared only on a derived
      ' class are not found.
      Dim _MethodInfo As MethodInfo = GetType(T).GetMethod(MethodName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)

      If _MethodInfo Is Nothing Then
        Throw New ArgumentException("There is no method '" & MethodName & "' for type '" & GetType(T).ToString & "'.")
      End If

      Try
        Return _MethodInfo.Invoke(Instance, Parameters)
      Catch ex As System.Exception
        Throw ex.InnerException
      End Try
    End Function

    Public Shared Function CallSharedMethod(Of T)(ByVal MethodName As String, ByVal Parameters() As Object) As Object
      ' Same name-only binding as CallInstanceMethod, but for static methods, invoked with no
      ' instance.
      Dim _MethodInfo As MethodInfo = GetType(T).GetMethod(MethodName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)

      If _MethodInfo Is Nothing Then
        Throw New ArgumentException("There is no method '" & MethodName & "' for type '" & GetType(T).ToString & "'.")
      End If

      Try
        Return _MethodInfo.Invoke(Nothing, Parameters)
      Catch ex As System.Exception
        Throw ex.InnerException
      End Try

     

    End Function
    ''' <summary>
    ''' Resolves against the instance's runtime type and accepts one bracketed index after the
    ''' property name.
    ''' </summary>
    Public Shared Function CallGetProperty(ByVal PropertyName As String, ByVal Instance As Object) As Object

      Dim forCollection As Boolean = False
      Dim CollectionIndex As Integer = 0
      Dim Output As Object = Nothing
      If PropertyName.Contains("[") Then

        ' Example: "Lines[3]" gives CollectionIndex 3 and PropertyName "Lines"; only the first
        ' bracket is read, everything from the first "[" on is dropped, and the bracketed text
        ' must parse as an Integer.
        Dim indexRegex = New Regex("(?<=\[)\w+(?=\])", RegexOptions.IgnoreCase)
        CollectionIndex = Integer.Parse(indexRegex.Matches(PropertyName)(0).Value)
        forCollection = True
        PropertyName = PropertyName.Remove(PropertyName.IndexOf("["))

      End If
      Dim _PropertyType As Type = Instance.GetType()

      Dim _PropertyInfo As PropertyInfo = _PropertyType.GetProperty(PropertyName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)

      If _PropertyInfo Is Nothing Then
        Throw New ArgumentException("There is no property '" & PropertyName & "' for type '" & _PropertyType.ToString & "'.")
      End If

      ' Passing True lets getters of any visibility be found.
      Dim _GetMethodInfo As MethodInfo = _PropertyInfo.GetGetMethod(True)

      If _GetMethodInfo Is Nothing Then
        _GetMethodInfo = _PropertyInfo.GetGetMethod(False)
      End If

      If _GetMethodInfo Is Nothing Then
        Throw New ArgumentException("There is no get method for '" & PropertyName & "' for type '" & _PropertyType.ToString & "'.")
      End If

      Try
        Output = _GetMethodInfo.Invoke(Instance, Nothing)
        If forCollection = False Then
          Return Output
        Else
          ' With an index, the property value must implement IList, and the element at that
          ' position is returned.
          Return CType(Output, IList)(CollectionIndex)

        End If

      Catch ex As System.Exception
        Throw ex.InnerException
      End Try

    End Function


    ''' <summary>
    ''' This generic form binds against T rather than the runtime type and has no index support.
    ''' </summary>
    Public Shared Function CallGetProperty(Of T)(ByVal PropertyName As String, ByVal Instance As T) As Object

      Dim _PropertyType As Type = GetType(T)

      Dim _PropertyInfo As PropertyInfo = _PropertyType.GetProperty(PropertyName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)

      If _PropertyInfo Is Nothing Then
        Throw New ArgumentException("There is no property '" & PropertyName & "' for type '" & GetType(T).ToString & "'.")
      End If

      Dim _GetMethodInfo As MethodInfo = _PropertyInfo.GetGetMethod(True)

      If _GetMethodInfo Is Nothing Then
        _GetMethodInfo = _PropertyInfo.GetGetMethod(False)
      End If

      If _GetMethodInfo Is Nothing Then
        Throw New ArgumentException("There is no get method for '" & PropertyName & "' for type '" & GetType(T).ToString & "'.")
      End If

      Try
        Return _GetMethodInfo.Invoke(Instance, Nothing)
      Catch ex As System.Exception
        Throw ex.InnerException
      End Try

    End Function

    ''' <summary>
    ''' Parameters go straight to the setter, so a plain property takes a one-element array holding
    ''' the new value; setters of any visibility are accepted.
    ''' </summary>
    Public Shared Sub CallSetProperty(Of T)(ByVal PropertyName As String, ByVal Instance As T, ByVal Parameters() As Object)

      Dim _PropertyInfo As PropertyInfo = GetType(T).GetProperty(PropertyName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)

      If _PropertyInfo Is Nothing Then
        Throw New ArgumentException("There is no property '" & PropertyName & "' for type '" & GetType(T).ToString & "'.")
      End If

      Dim _SetMethodInfo As MethodInfo = _PropertyInfo.GetSetMethod(True)

      If _SetMethodInfo Is Nothing Then
        _SetMethodInfo = _PropertyInfo.GetSetMethod(False)
      End If

      If _SetMethodInfo Is Nothing Then
        Throw New ArgumentException("There is no set method for '" & PropertyName & "' for type '" & GetType(T).ToString & "'.")
      End If

      Try
        _SetMethodInfo.Invoke(Instance, Parameters)
      Catch ex As System.Exception
        Throw ex.InnerException
      End Try

    End Sub

  End Class

End Namespace
