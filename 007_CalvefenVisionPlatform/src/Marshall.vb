' Creates an object of type T in-process when running as 32-bit; otherwise it obtains a remoting
' proxy to an instance hosted by a separate helper process. The helper is started on demand from
' WorkingDirectory and fed one "AssemblyFullName:TypeFullName" line per new type, answering with a
' "url:" line. The URL is cached per type name, so later requests for that type skip the helper.
' Both methods share the process and the cache and reset them together.
Imports System.IO
Imports System.Reflection

Public Module Marshall
  Private remoteProc As Process
  Private urls As New Dictionary(Of String, String)

  Property WorkingDirectory As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
  Property MarshallProcess As String = Path.Combine(WorkingDirectory, "Marshall32.exe")

  Function get32BitInstance(Of T As MarshalByRefObject)() As T
    If Not Environment.Is64BitProcess Then
      Return Activator.CreateInstance(Of T)()

    Else
      ' Serialises the URL cache, starting the helper and each request/reply pair so replies are not
      ' interleaved.
      SyncLock Marshall.MarshallProcess
        ' Forgets a helper that has exited, together with its URLs, so the next request starts a
        ' new one.
        If remoteProc IsNot Nothing AndAlso remoteProc.HasExited Then
          remoteProc = Nothing
          urls.Clear()
        End If

        Dim T_type As Type = GetType(T)

        Dim url As String
        If urls.ContainsKey(T_type.FullName) Then
          url = urls(T_type.FullName)
        Else
          If remoteProc Is Nothing Then
            Dim info As New ProcessStartInfo With {.WorkingDirectory = WorkingDirectory, .FileName = MarshallProcess, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True, .RedirectStandardError = True}
            remoteProc = System.Diagnostics.Process.Start(info)
          End If
          remoteProc.StandardInput.WriteLine(String.Format("{0}:{1}", T_type.Assembly.FullName, T_type.FullName))
          url = remoteProc.StandardOutput.ReadLine
          ' Any reply other than a "url:" line, including end of stream, ends the helper. Its
          ' input is closed and its remaining output is read into the exception message.
          If url IsNot Nothing AndAlso url.StartsWith("url:") Then
            url = url.Substring(4)
          Else
            urls.Clear()
            remoteProc.StandardInput.Close()
            Dim msg As String = url & remoteProc.StandardOutput.ReadToEnd
            remoteProc.Close()
            remoteProc = Nothing
            Throw New InvalidProgramException(msg)
          End If
          urls.Add(T_type.FullName, url)
        End If

        Return DirectCast(Activator.GetObject(T_type, url), T)
      End SyncLock
    End If
  End Function

  Public Sub forceClose()
    If remoteProc IsNot Nothing Then
      SyncLock Marshall.MarshallProcess
        urls.Clear()
        ' Closing standard input first gives the helper end-of-input; Close then releases this
        ' side's handles without killing the process.
        remoteProc.StandardInput.Close()
        remoteProc.Close()
        remoteProc = Nothing
      End SyncLock
    End If
  End Sub
End Module
