' Compiles user-written breakpoint scripts into an in-memory Visual Basic assembly and attaches
' their handlers to module events. BuildAndInitialise loads the event list and custom references,
' then calls CompileAndValidate. Whenever a build reports any message, it drops the files involved
' and builds again. CompileAndValidate writes each script to a fresh temp folder and collects
' reference paths from the custom and default assemblies and their direct references. A clean
' build is stored in the module-level BreakpointAssembly, which BuildAndInitialise passes to the
' events. Before new hooks are installed, the old hooks are uninstalled and the resolve handler is
' detached, so a rebuild replaces the earlier handlers.
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports Microsoft.CSharp
Imports System.Drawing
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Core

Namespace Admin.Breakpoints

    Public Module BreakpointCompiler
        Class BreakpointErrorList
            Inherits List(Of BreakPointError)

            ''' <summary>
            ''' Items are split on IsWarning alone, so WarningCount plus ErrorCount always equals
            ''' Count.
            ''' </summary>
            Public ReadOnly Property WarningCount() As Integer
                Get
                    Return Me.Where(Function(obj) obj.IsWarning).Count
                End Get
            End Property
            Public ReadOnly Property ErrorCount() As Integer
                Get
                    Return Me.Where(Function(obj) Not obj.IsWarning).Count
                End Get
            End Property

            ''' <summary>
            ''' Holds the source keys that were written for this compile, even when the build
            ''' succeeds. BuildAndInitialise falls back to this list when no error names one of
            ''' these files.
            ''' </summary>
            Private _BuiltFiles As List(Of String) = Nothing
            Public ReadOnly Property BuiltFiles() As List(Of String)
                Get
                    Return _BuiltFiles
                End Get
            End Property

            Public Sub New(ByVal errors As CompilerErrorCollection, ByVal BuiltFiles As List(Of String))
                _BuiltFiles = BuiltFiles
                ' Passing Nothing gives an empty list, which is how both a clean build and an
                ' empty source are reported.
                If errors Is Nothing = False Then
                    For Each Error1 As CompilerError In errors
                        Me.Add(New BreakPointError(Error1))
                    Next
                End If
            End Sub
        End Class

        Class BreakPointError

            Public ReadOnly Property LineNumber() As Integer

            Public ReadOnly Property Code() As String

            Public ReadOnly Property ErrorText() As String

            Public ReadOnly Property IsWarning() As Boolean

            Public ReadOnly Property FileName() As String

            Public ReadOnly Property ErrorTypeIcon() As Image
                Get
                    If IsWarning Then
                        Return My.Resources.Warning16
                    Else
                        Return My.Resources.Error16
                    End If
                End Get
            End Property

            Friend Sub New(ByVal oError As CompilerError)
                Me._LineNumber = oError.Line
                Me._Code = oError.ErrorNumber
                Me._ErrorText = oError.ErrorText
                Me._IsWarning = oError.IsWarning
                ' Only the bare file name is kept, so a path under the temp folder ending in
                ' Click.vb becomes Click.vb and can be matched against the source keys in
                ' BuiltFiles.
                Me._FileName = System.IO.Path.GetFileName(oError.FileName)
            End Sub
        End Class

        ''' <summary>
        ''' Filled on the first call and never rebuilt, so assemblies loaded into the AppDomain
        ''' later are not added to the defaults.
        ''' </summary>
        Private _assemblyNames As List(Of AssemblyName) = Nothing
        Public Function GetBreakpointDefaultAssemblies() As IEnumerable(Of AssemblyName)
            If _assemblyNames Is Nothing Then
                ' Get a list of base assemblies you want to import based on file referencing.
                Dim AssembliesByName As New List(Of String) From {
                    "Calvefen.Vision.Platform.dll", "Calvefen.Vision.WinUI.dll", _
                    "Calvefen.Vision.Module.Coordinator.dll",
                    "mscorlib.dll", "System.Drawing.dll", "System.Data.dll",
                    "System.Data.Linq.dll", "System.Windows.Forms.dll",
                    "System.Xml.dll", "System.Xml.Linq.dll", "Csla.dll"
                    }
                ' Get a list of base assemblies you want to import based on namespace. 
                ' This is added incase breakpoints reference assemblys which cannot be loaded
                Dim AssembliesByNamespace As New List(Of String) From {
                "DevExpress.XtraEditors", "DevExpress.Data", "DevExpress.Utils"
                }
                _assemblyNames = New List(Of AssemblyName)
                ' Matches on the manifest module's file name, so an entry such as Csla.dll must
                ' match the loaded file name exactly.
                _assemblyNames.AddRange(AppDomain.CurrentDomain.GetAssemblies.Where(
                    Function(obj) AssembliesByName.Contains(obj.ManifestModule.Name)
                    ).Select(Function(obj) obj.GetName()))

                ' Takes the simple name, which is the text of FullName before the first comma, and
                ' matches it by prefix. Any assembly whose name starts with DevExpress.Utils is
                ' included whatever follows.
                _assemblyNames.AddRange(AppDomain.CurrentDomain.GetAssemblies.Where(
                    Function(obj) AssembliesByNamespace.Any(Function(obj1) obj.FullName.Split(","c)(0).StartsWith(obj1))
                    ).Select(Function(obj) obj.GetName))
            End If
            ' Builds a new sorted query over the cached list on each call, ordered by simple name.
            Return _assemblyNames.Distinct.OrderBy(Function(obj) obj.Name)
        End Function

        Public Function BuildAndInitialise() As IEnumerable(Of String)
            Dim ErrorLines As New List(Of String)
            If LicenseRights.FeatureRights.HasBreakpoints Then
                Dim bpEvents As BreakpointEventInfoList = BreakpointEventInfoList.GetList()
                Dim bpAssyReferences As BreakpointReferenceInfoList = BreakpointReferenceInfoList.GetList()
                Dim oBreakpointErrors As BreakpointErrorList = BreakpointCompiler.CompileAndValidate(bpEvents.GetCodeToBuild, bpAssyReferences.GetCustomReferencedAssemblies)
                ' The loop repeats until a compile returns no errors or warnings. Every file
                ' dropped on the way is added to ErrorLines, so the caller gets the full list of
                ' scripts that were excluded.
                While oBreakpointErrors.Count > 0
                    ' Put Errors into ErrorList
                    Dim oFailedFiles As List(Of String) = oBreakpointErrors.Select(Function(obj) obj.FileName).Distinct.ToList
                    ' An error that names none of the built files cannot be traced to one script, so every built file is dropped.
                    If Not oFailedFiles.Any(Function(obj) oBreakpointErrors.BuiltFiles.Contains(obj)) Then oFailedFiles = oBreakpointErrors.BuiltFiles.Distinct.ToList
                    ' Failing names are recorded before exclusion, so the returned list contains
                    ' files, not individual messages.
                    ErrorLines.AddRange(oFailedFiles)

                    'Remove Events
                    bpEvents.MarkNotIncluded(oFailedFiles)
                    ' Recompile
                    oBreakpointErrors = BreakpointCompiler.CompileAndValidate(bpEvents.GetCodeToBuild, bpAssyReferences.GetCustomReferencedAssemblies)
                End While
                ' Hooks from an earlier build are removed first so that event handlers and the
                ' resolve handler are not attached twice.
                If installedHooks Is Nothing = False Then
                    installedHooks.UnInstall()
                    RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDynamicReferencedAssembly
                End If
                ' Passes on whatever assembly the last CompileAndValidate call left in the
                ' module-level field.
                bpEvents.SetBreakpointAssembly(BreakpointAssembly)
                ' The resolve handler is only needed when custom references exist.
                If bpAssyReferences.Count > 0 Then
                    AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDynamicReferencedAssembly
                End If
                ' Kept so the next BuildAndInitialise call can uninstall exactly these hooks.
                installedHooks = bpEvents
                installedHooks.Install()
            End If

            Return ErrorLines.Distinct.OrderBy(Function(obj) obj)
        End Function

        Private installedHooks As BreakpointEventInfoList = Nothing
        Private BreakpointAssembly As Assembly = Nothing

        Public Function CompileAndValidate(ByVal source As Dictionary(Of String, String), ByVal CustomAssemblies As IEnumerable(Of AssemblyName)) As BreakpointErrorList

            ' Throws instead of returning an empty list, so callers must check the licence right
            ' before calling.
            If LicenseRights.FeatureRights.HasBreakpoints = False Then Throw New UnauthorizedAccessException("Unauthorised Access: To use this method you must purchase the breakpoint feature.")

            Dim oResultCollection As BreakpointErrorList
            Dim BuildPaths As New List(Of String)
            Dim BuiltFiles As New List(Of String)
            ' An empty source skips the temp folder and the compiler and returns an empty list.
            ' BreakpointAssembly keeps its previous value in this case.
            If source.Count = 0 Then
                oResultCollection = New BreakpointErrorList(Nothing, BuiltFiles)
            Else
                ' Create Temp Directory and Build Paths
                Dim sTempPath As String = System.IO.Path.GetTempPath
                ' A new GUID-named folder for each call keeps builds from overwriting each other's
                ' files and makes the recursive delete touch only this build.
                Dim sTempProjPath As String = System.IO.Path.Combine(sTempPath, Guid.NewGuid.ToString)
                If IO.Directory.Exists(sTempProjPath) Then IO.Directory.Delete(sTempProjPath, True)
                IO.Directory.CreateDirectory(sTempProjPath)
                Try
                For Each kvp As KeyValuePair(Of String, String) In source
                    Dim sCodePath As String = IO.Path.Combine(sTempProjPath, kvp.Key)
                    System.IO.File.WriteAllText(sCodePath, kvp.Value)
                    BuildPaths.Add(sCodePath)
                    BuiltFiles.Add(kvp.Key)
                Next

                Dim objCompilerParameters As New CompilerParameters
                objCompilerParameters.GenerateExecutable = False
                ' The assembly is loaded in memory rather than written to disk, so
                ' CompiledAssembly is the only handle to it.
                objCompilerParameters.GenerateInMemory = True
                objCompilerParameters.CompilerOptions = "/target:library"
                objCompilerParameters.IncludeDebugInformation = False
                objCompilerParameters.CompilerOptions &= " /optimize"

                Dim BuildAssembliesPath As New List(Of String)
                ' Harvest All assemblies into a folder to avoid collisions
                For Each oAssemblyName As AssemblyName In CustomAssemblies.Concat(GetBreakpointDefaultAssemblies).Distinct
                    Dim oAssembly As Assembly = AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(obj) obj.FullName = oAssemblyName.FullName)
                    If oAssembly Is Nothing Then
                        oAssembly = Assembly.Load(oAssemblyName)
                    End If
                    BuildAssembliesPath.Add(oAssembly.Location)
                    For Each SubAssemblyName As AssemblyName In oAssembly.GetReferencedAssemblies
                        Dim SubAssembly As Assembly = AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(obj) obj.FullName = SubAssemblyName.FullName)
                        If SubAssembly Is Nothing Then SubAssembly = Assembly.Load(SubAssemblyName)
                        BuildAssembliesPath.Add(SubAssembly.Location)
                    Next
                Next
                ' Distinct removes the repeated paths that appear when several assemblies share a
                ' reference.
                objCompilerParameters.ReferencedAssemblies.AddRange(BuildAssembliesPath.Distinct.ToArray)

                Using c1 As CodeDomProvider = CodeDomProvider.CreateProvider("VB")
                    Dim sResults As CompilerResults = c1.CompileAssemblyFromFile(objCompilerParameters, BuildPaths.ToArray)
                    ' Warnings are treated like errors, so a build with only warnings is rejected
                    ' and BreakpointAssembly is cleared.
                    If sResults.Errors.HasErrors OrElse sResults.Errors.HasWarnings Then
                        BreakpointAssembly = Nothing
                        System.IO.Directory.Delete(sTempProjPath, True)
                        oResultCollection = New BreakpointErrorList(sResults.Errors, BuiltFiles)
                    Else
                        System.IO.Directory.Delete(sTempProjPath, True)
                        BreakpointAssembly = sResults.CompiledAssembly

                        oResultCollection = New BreakpointErrorList(Nothing, BuiltFiles)
                    End If
                End Using
                Finally
                    ' Removes the folder if writing, loading or compiling throws. Both normal
                    ' branches have already deleted it, so the Exists check avoids a second
                    ' delete.
                    If IO.Directory.Exists(sTempProjPath) Then IO.Directory.Delete(sTempProjPath, True)
                End Try
            End If
            Return oResultCollection
        End Function

        ''' <summary>
        ''' Hook this up to AppDomain.CurrentDomain.Unload(here, args)
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RemoveAssemblyResolveHandler()
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDynamicReferencedAssembly
        End Sub

        Private Function ResolveDynamicReferencedAssembly(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
            ' Answers only requests coming from a dynamic assembly or one with no file location,
            ' such as an assembly loaded from memory. It returns the already-loaded assembly whose
            ' full name matches. Every other request returns Nothing, leaving normal probing in
            ' charge.
            If args.RequestingAssembly Is Nothing = False AndAlso (args.RequestingAssembly.IsDynamic OrElse args.RequestingAssembly.Location = String.Empty) Then
                ' This Handles Resolving to dynamic assemblies
                ' Added to allow bypass of load environment when loading dynamic assemblies.
                Return AppDomain.CurrentDomain.GetAssemblies.FirstOrDefault(Function(obj) obj.GetName.FullName = args.Name)
            Else
                ' Not satisified give up
                Return Nothing
            End If
        End Function
    End Module

End Namespace
