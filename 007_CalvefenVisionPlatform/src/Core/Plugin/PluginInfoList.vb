' Builds and caches, per plugin type T, a list holding one instance of each type whose direct base
' class has T's simple name. Types are found in the calling assembly and in each DLL under a
' plugin folder of the current directory. GetList builds the list on first use, and
' InvalidateCache forces a rescan on the next call.
Imports System.IO
Imports System.Reflection
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Plugin

  <Serializable()>
  Public Class PluginInfoList(Of T)
    Inherits List(Of T)

    Private Shared cacheList As   _
        New Dictionary(Of String, _
        PluginInfoList(Of T))

    Public Shared Function GetList() As PluginInfoList(Of T)

      If Not cacheList.ContainsKey(GetType(T).FullName) Then
        cacheList.Add(GetType(T).FullName, New PluginInfoList(Of T))
      End If

      Return cacheList(GetType(T).FullName)

    End Function

    Public Shared Sub InvalidateCache()
      cacheList =         New Dictionary(Of String, _
        PluginInfoList(Of T))
    End Sub

    Private Sub New()


      FindTypes(Reflection.Assembly.GetCallingAssembly)

      '' Add plugins from a user's plugin DIR
      Dim pluginDir As String = String.Format("{0}\{1}", _
                                 Directory.GetCurrentDirectory, "plugin")
      If Directory.Exists(pluginDir) Then
        Dim fileList As String() = Directory.GetFiles(pluginDir, "*.dll")
        For Each file As String In fileList
          Dim newAssembly As Assembly = Assembly.LoadFrom(file)
          FindTypes(newAssembly)
        Next
      End If

    End Sub

    Private Sub FindTypes(ByVal assembly As Assembly)
      Try
        For Each type As Type In assembly.GetValidTypes()
          If Not type.BaseType Is Nothing Then
            ' Only the immediate base class's simple name is compared, ignoring namespace; each
            ' match needs a public parameterless constructor for CreateInstance.
            If type.BaseType.Name.Equals(GetType(T).Name) Then
              Dim obj As T = assembly.CreateInstance(type.FullName)
              MyBase.Add(obj)
            End If
          End If
        Next
      Catch ex As System.Exception
        ' eat it
      End Try

    End Sub

  End Class

End Namespace
