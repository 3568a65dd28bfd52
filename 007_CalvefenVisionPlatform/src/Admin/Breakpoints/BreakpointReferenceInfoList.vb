' Loads every row of the breakpoint reference table and turns the stored assemblies into assembly
' names that can be used as references. GetCustomReferencedAssemblies clears the runtime cache
' directory, writes each assembly that is not already loaded into a fresh subfolder, and loads it
' from there. It collects names for both the newly loaded and the already loaded assemblies, with
' duplicates removed.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin.Breakpoints

    <Serializable()> _
    Public NotInheritable Class BreakpointReferenceInfoList
        Inherits CalvefenReadOnlyListBase(Of BreakpointReferenceInfoList, BreakpointReferenceInfo)

#Region " Properties "

        Friend Function GetCustomReferencedAssemblies() As IEnumerable(Of Reflection.AssemblyName)

            Dim aNames As New List(Of Reflection.AssemblyName)

            ' Write all Custom Assemblies to Temp Folder
            BreakpointHelper.DeleteDirectoryContents(BreakpointHelper.RuntimeDirectoryCache)
            ' A GUID-named subfolder gives each call its own directory for the files it writes.
            Dim tempFolder As String = System.IO.Path.Combine(BreakpointHelper.RuntimeDirectoryCache, Guid.NewGuid.ToString)
            System.IO.Directory.CreateDirectory(tempFolder)

            For Each a In Me

                ' A failure for one entry, such as a write or load error, is caught and ignored:
                ' that entry adds no name and the loop moves on to the next.
                Try

                    ' Matching is by manifest module file name against assemblies already in the
                    ' current AppDomain, so an assembly loaded earlier is reused instead of being
                    ' written and loaded again.
                    If Not AppDomain.CurrentDomain.GetAssemblies.Any(Function(obj) obj.ManifestModule.Name = a.AssemblyFileName) Then

                        'load in cache
                        Dim path As String = System.IO.Path.Combine(tempFolder, a.AssemblyFileName)
                        System.IO.File.WriteAllBytes(path, a.AssemblyInBytes)
                        ' LoadFrom loads the written file into the current AppDomain, so on a
                        ' later call the check above finds it and takes the other branch.
                        aNames.Add(Reflection.Assembly.LoadFrom(path).GetName)

                    Else

                        aNames.Add(AppDomain.CurrentDomain.GetAssemblies.First(Function(obj) obj.ManifestModule.Name = a.AssemblyFileName).GetName)

                    End If

                Catch ex As System.Exception

                End Try

            Next

            'return recently loaded assemblies
            Return aNames.Distinct

        End Function

#End Region

#Region " Synchronised "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

        ''' <summary>
        ''' Follows the same fetch pattern as the event list: unlock, pause notifications, add one
        ''' child per row, then relock and resume notifications.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            IsReadOnly = False

            RaiseListChangedEvents = False

            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[admin].[BreakpointReference]")

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                        While reader.Read()

                            Me.Add(BreakpointReferenceInfo.GetObject(reader))

                        End While

                    End Using

                End Using

            End Using

            IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub


#End Region

    End Class

End Namespace
