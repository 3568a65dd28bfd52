' A process-wide cache of detail objects, keyed by type and integer id and reached through the
' single shared instance from GetCache. On a miss it calls either the type's own static
' GetObject(Integer), found by reflection and remembered per type, or a caller-supplied fetch
' delegate. The result is kept until Flush. Every dictionary access is serialized by locking on
' that shared instance.
#Region " Imports "

#End Region

#Region " DetailInfoCache "

Namespace Core
    Friend NotInheritable Class DetailInfoCache
#Region " Member Variables "

        Private objectDictionary As New Generic.Dictionary(Of String, Object)
        Private methodDictionary As New Generic.Dictionary(Of String, System.Reflection.MethodInfo)
        Private Shared ReadOnly instance As New DetailInfoCache

#End Region

#Region " Public Methods "

#Region " GetCache "

        Public Shared Function GetCache() As DetailInfoCache
            Return instance
        End Function

#End Region

#Region " GetObject "

        Public Function GetObject(Of T)(ByVal objectId As Integer) As T
            ' A type Ns.Item with id 42 gives the key "Ns.Item.42". The method key is the type
            ' name alone, so each type is reflected only once.
            Dim key As String = String.Format("{0}.{1}", GetType(T).FullName, objectId)
            Dim methodKey As String = String.Format("{0}", GetType(T).FullName)
            SyncLock instance
                If Not objectDictionary.ContainsKey(key) Then
                    If Not methodDictionary.ContainsKey(methodKey) Then
                        methodDictionary.Add(methodKey, GetType(T).GetMethod("GetObject", Reflection.BindingFlags.CreateInstance Or Reflection.BindingFlags.NonPublic Or _
                                                                                          Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public, Nothing, _
                                                                                          New Type() {GetType(Integer)}, Nothing))
                    End If
                    Dim getObjectInfo As Reflection.MethodInfo = methodDictionary(methodKey)
                    ' The entry is added only after Invoke returns, so a fetch that throws leaves
                    ' nothing cached and the next call retries.
                    objectDictionary.Add(key, getObjectInfo.Invoke(Nothing, New Object() {objectId}))
                End If

                Return CType(objectDictionary(key), T)
            End SyncLock
        End Function

        Public Function GetObject(Of T)(ByVal objectId As Integer, ByVal fetchHandler As Func(Of Integer, T)) As T
            ' The handler's method name is part of the key, so results from different handlers, or
            ' from the reflection overload, are cached separately for the same id.
            Dim key As String = String.Format("{0}.{1}.{2}", GetType(T).FullName, fetchHandler.Method.Name, objectId)
            SyncLock instance
                If Not objectDictionary.ContainsKey(key) Then
                    objectDictionary.Add(key, fetchHandler.Invoke(objectId))
                End If
                Return CType(objectDictionary(key), T)
            End SyncLock
        End Function

#End Region

#Region " Flush "

        Public Sub Flush()

            SyncLock instance
                ' Only fetched objects are dropped. The reflected MethodInfo entries stay, so
                ' later misses skip the lookup.
                objectDictionary.Clear()
            End SyncLock

        End Sub

#End Region

#End Region

    End Class

End Namespace

#End Region
