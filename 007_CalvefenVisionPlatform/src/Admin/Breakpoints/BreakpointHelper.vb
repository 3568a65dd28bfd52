' Finds breakpoint modules and their events by reflection over the executing assembly, and caches
' both in dictionaries that are built on first use. Modules is built first, and BreakpointEvents
' is built from it, keying each event as "Module.Category.Event". The name inspection helpers
' split those keys back into their parts. The signature helpers turn an event's handler type into
' Visual Basic source text. Two temp-folder paths and a cleanup routine serve the cache
' directories.
Imports System.IO
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin.Breakpoints
Friend Module BreakpointHelper

#Region " Module Discovery "

    ''' <summary>
    ''' Built once, on the first read of Modules, and reused after that. It is keyed by the module's
    ''' type name, so two module types with the same name would make Add throw.
    ''' </summary>
    Private _modules As Dictionary(Of String, BreakpointModuleBase)
    Friend ReadOnly Property Modules As Dictionary(Of String, BreakpointModuleBase)
        Get
            If _modules Is Nothing Then
                _modules = New Dictionary(Of String, BreakpointModuleBase)

                ' Only concrete classes whose direct base is BreakpointModuleBase qualify, so a
                ' class that derives through an intermediate class is skipped. Each one must
                ' expose a public Shared parameterless GetBreakpoint that returns the module
                ' instance.
                For Each breakpointModuleType As Type In System.Reflection.Assembly.GetExecutingAssembly().
                    GetTypes().
                    Where(Function(obj) obj.IsClass AndAlso
                        obj.BaseType Is GetType(BreakpointModuleBase) AndAlso
                        Not obj.IsAbstract)

                    Dim breakpointModule As Object =
                        breakpointModuleType.GetMethod("GetBreakpoint", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public).Invoke(Nothing, {})
                    _modules.Add(breakpointModuleType.Name, DirectCast(breakpointModule, BreakpointModuleBase))
                Next

            End If

            Return _modules
        End Get
    End Property

#End Region


#Region " Event Discovery "

    ''' <summary>
    ''' Keys are "ModuleName.CategoryName.EventName", for example "Sales.Lines.CellValueChanged". A
    ''' repeated key makes Add throw.
    ''' </summary>
    Private _breakpointEvents As Dictionary(Of String, Reflection.EventInfo)
    Friend ReadOnly Property BreakpointEvents As Dictionary(Of String, Reflection.EventInfo)
        Get

            If _breakpointEvents Is Nothing Then
                _breakpointEvents = New Dictionary(Of String, Reflection.EventInfo)

                For Each module1 As KeyValuePair(Of String, BreakpointModuleBase) In Modules

                    For Each evt As Reflection.EventInfo In module1.Value.GetType().GetEvents(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)

                        ' Every public instance event of a module needs this attribute, because
                        ' CategoryName is read from it with no check.
                        Dim categoryAttribute As BreakpointEventCategoryAttribute =
                            TryCast(evt.GetCustomAttributes(GetType(BreakpointEventCategoryAttribute), False).FirstOrDefault(), BreakpointEventCategoryAttribute)
                        _breakpointEvents.Add($"{module1.Value.ModuleName}.{categoryAttribute.CategoryName}.{evt.Name}", evt)

                    Next
                Next

            End If

            Return _breakpointEvents
        End Get
    End Property

#End Region


#Region " Module & Method Name Inspections "

    Friend ReadOnly Property ModuleNames As IEnumerable(Of String)
        Get
            Return Modules.OrderBy(Function(obj) obj.Value.ModuleName).Select(Function(obj) obj.Value.ModuleName)
        End Get
    End Property

    ''' <summary>
    ''' The split assumes names hold no dots. For "Sales.Lines.CellValueChanged", this returns
    ''' "Sales" and GetCategoryName returns "Lines".
    ''' </summary>
    Friend Function GetModuleName(EventKey As String) As String
        Return EventKey.Split("."c)(0)
    End Function

    Friend Function GetCategoryName(EventKey As String) As String
        Return EventKey.Split("."c)(1)
    End Function

    Friend ReadOnly Property ModuleCategoryNames(ModuleName As String) As IEnumerable(Of String)
        Get
            ' Sorting before Distinct yields each category of the module once, in alphabetical
            ' order.
            Return BreakpointEvents.Where(Function(obj) GetModuleName(obj.Key) = ModuleName).
                OrderBy(Function(obj) GetCategoryName(obj.Key)).
                Select(Function(obj) GetCategoryName(obj.Key)).
                Distinct()
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown combination, which GetMethodSignature then turns into an
    ''' empty string.
    ''' </summary>
    Friend Function GetEventInfo(ModuleName As String, CategoryName As String, EventName As String) As System.Reflection.EventInfo

        Dim Key As String = $"{ModuleName}.{CategoryName}.{EventName}"

        If BreakpointEvents.ContainsKey(Key) Then
            Return BreakpointEvents.Item(Key)
        End If

        Return Nothing
    End Function

    Friend Function GetMethodSignature(ModuleName As String, CategoryName As String, EventName As String) As String
        Return GetMethodSignature(GetEventInfo(ModuleName, CategoryName, EventName))
    End Function

    Friend Function GetMethodSignature(eventInfo As Reflection.EventInfo) As String

        If eventInfo Is Nothing Then
            Return String.Empty
        End If

        ' Builds the text from the delegate's Invoke parameters, passing ", " as the separator. A
        ' parameter typed "X`1[Y]" is written as "X(Of Y)".
        Return String.Format("Public Sub Invoke({0})", eventInfo.EventHandlerType.GetMethod("Invoke").
            GetParameters.
            Select(Function(obj) String.Format("ByVal {0} As {1}", obj.Name, obj.ParameterType.ToString().Replace("`1[", "(Of ").Replace("]", ")"))).
            ToDelimeterSeparatedString(", "))

    End Function

#End Region


#Region " Cache Utility Methods "

    Friend ReadOnly Property RuntimeDirectoryCache As String
        Get
            Return Path.Combine(Path.GetTempPath(), "CalvefenBreakpointRuntimeCache")
        End Get
    End Property

    Friend ReadOnly Property DesigntimeDirectoryCache As String
        Get
            Return Path.Combine(Path.GetTempPath(), "CalvefenBreakpointDesigntimeCache")
        End Get
    End Property

    ''' <summary>
    ''' Empties the folder but keeps the folder itself. A file or subfolder that can't be deleted is
    ''' skipped so the rest are still removed, and a missing folder does nothing.
    ''' </summary>
    Friend Sub DeleteDirectoryContents(path As String)

        If Not Directory.Exists(path) Then Return

        For Each Filename As String In Directory.GetFiles(path)
            Try : File.Delete(Filename) : Catch ex As Exception : End Try
        Next

        For Each DirectoryName As String In Directory.GetDirectories(path)
            Try : Directory.Delete(DirectoryName, True) : Catch ex As Exception : End Try
        Next

    End Sub

#End Region

End Module
End Namespace
