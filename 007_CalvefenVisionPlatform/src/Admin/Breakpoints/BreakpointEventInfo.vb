' Read-only record of one breakpoint event row, holding the module, category and event it targets
' plus the user's code. Child_Fetch fills the fields from the reader and derives the signature,
' EventInfo and target module object through BreakpointHelper. It also sets Include when the row
' is active and has code. Once BreakpointAssembly is assigned, the Delegate property binds the
' compiled Invoke method to the event's handler type. Install and UnInstall then attach or detach
' it on ModuleObject. BreakpointAssembly must be set before Delegate, Install or UnInstall are
' used, because CompiledType looks the type up in it.
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Reflection
Imports System.Text
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Admin.Breakpoints

    <Serializable()> _
    Public NotInheritable Class BreakpointEventInfo
        Inherits CalvefenReadOnlyBase(Of BreakpointEventInfo)

#Region " Properties "
        ''' <summary>
        ''' The event handler's Invoke parameters determine which method is looked up on the
        ''' compiled type, and that method must have the same name.
        ''' </summary>
        Private Const METHOD_NAME As String = "Invoke"
        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        Private _ModuleName As String
        Public ReadOnly Property ModuleName() As String
            Get
                Return _ModuleName
            End Get
        End Property

        Private _CategoryName As String
        Public ReadOnly Property CategoryName() As String
            Get
                Return _CategoryName
            End Get
        End Property

        Private _EventName As String
        Public ReadOnly Property EventName() As String
            Get
                Return _EventName
            End Get
        End Property

        Private _MethodSignature As String
        Public ReadOnly Property MethodSignature() As String
            Get
                Return _MethodSignature
            End Get
        End Property

        Public ReadOnly Property ModuleObject() As BreakpointModuleBase
            Get
                Return _ModuleObject
            End Get
        End Property
        Private _ModuleObject As BreakpointModuleBase
        Private _EventInfo As EventInfo
        Private _BreakpointAssembly As Assembly

        Private _delegate As [Delegate]
        Private _Include As Boolean

        Public ReadOnly Property EventFileName() As String
            Get
                ' For example, EventName Click gives Click.vb.
                Return [String].Format("{0}.vb", EventName)
            End Get
        End Property

        Public ReadOnly Property CompiledType() As Type
            Get
                ' For example, module Scanner, category Input and event Click look up
                ' Breakpoints.Scanner.Input.Click. The result is Nothing while no assembly has
                ' been assigned.
                Return BreakpointAssembly?.GetType([String].Format("Breakpoints.{0}.{1}.{2}", ModuleName, CategoryName, EventName))
            End Get
        End Property

        Public ReadOnly Property EventInfo() As EventInfo
            Get
                Return _EventInfo
            End Get
        End Property

        Public Property BreakpointAssembly As Assembly
            Get
                Return Me._BreakpointAssembly
            End Get
            Set(value As Assembly)
                Me._BreakpointAssembly = value
            End Set
        End Property


        ''' <summary>
        ''' Builds the delegate of the event info parameter
        ''' that is then linked with the user method code
        ''' </summary>
        ''' <returns>A delegate representing the event</returns>
        Public ReadOnly Property [Delegate]() As [Delegate]
            Get
                ' Built once and reused, so Install and UnInstall pass the same delegate instance,
                ' which RemoveEventHandler needs in order to find the handler that was added.
                If _delegate Is Nothing Then
                    '	Get the event parameter list
                    Dim plist = EventInfo.EventHandlerType.GetMethod(METHOD_NAME).GetParameters()

                    '	Convert to array of types
                    Dim args = plist.Select(Function(p) p.ParameterType).ToArray()

                    '	Get method information
                    Dim compiled = CompiledType
                    If compiled Is Nothing Then
                        Throw New InvalidOperationException([String].Format("Type for event {0}.{1}.{2} was not found", ModuleName, CategoryName, EventName))
                    End If
                    ' Matches on both name and exact parameter types, so a compiled Invoke with
                    ' different parameter types is reported as missing.
                    Dim method = compiled.GetMethod(METHOD_NAME, args)

                    If method Is Nothing Then
                        Throw New MissingMethodException([String].Format("Method {0} was not found", METHOD_NAME))
                    End If

                    ' The two-argument CreateDelegate overload binds a static method, so the
                    ' compiled Invoke has to be Shared.
                    _delegate = System.Delegate.CreateDelegate(EventInfo.EventHandlerType, method)
                End If
                Return _delegate
            End Get
        End Property

        Public Property Include As Boolean
            Get
                Return _Include
            End Get
            Set(value As Boolean)
                Me._Include = value
            End Set
        End Property


        Public Function HasCode() As Boolean
            ' Builds the generated stub for this event from its names and signature, then passes
            ' it together with the stored Code to BreakpointSolutionEvent.HasCode.
            Return BreakpointSolutionEvent.HasCode(BreakpointSolutionEvent.CreateCode(Me.ModuleName, Me.CategoryName, Me.EventName, Me.MethodSignature), Me.Code)
        End Function
#End Region

        Public Sub Install()
            EventInfo.AddEventHandler(ModuleObject, [Delegate])
        End Sub

        Public Sub UnInstall()
            EventInfo.RemoveEventHandler(ModuleObject, [Delegate])
        End Sub

#Region " Data Access "

        ''' <summary>
        ''' Private so that instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods
        End Sub


        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As BreakpointEventInfo
            Return DataPortal.FetchChild(Of BreakpointEventInfo)(dr)
        End Function


        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                Me._Id = .GetInteger("BreakpointEventId")
                Me._ModuleName = .GetString("ModuleName")
                Me._CategoryName = .GetString("CategoryName")
                Me._EventName = .GetString("EventName")
                ' The signature is derived from the three names rather than read from the row.
                Me._MethodSignature = BreakpointHelper.GetMethodSignature(ModuleName, CategoryName, EventName)
                Me._Code = .GetString("Code")
                Me._Active = .GetBoolean("IsActive")
                ' Inactive events and events without code start excluded from the build.
                Me.Include = (Me.Active AndAlso Me.HasCode())
                Me._EventInfo = BreakpointHelper.GetEventInfo(ModuleName, CategoryName, EventName)
                ' The target instance is looked up by the simple name of the type that declares
                ' the event.
                Me._ModuleObject = BreakpointHelper.Modules.Item(EventInfo.DeclaringType.Name)
            End With
        End Sub

#End Region

    End Class

End Namespace
