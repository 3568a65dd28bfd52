' Describes the controls a mass update task shows. MassUpdateControl is a serializable, settable
' record of a control's name, prompt and bound property. MassUpdateParameterAttribute marks a
' single property with the control type name to render, optionally with either a lookup
' enumeration type or a segment priority level.
Namespace Core.MassUpdate

    ''' <summary>
    ''' Defines the properties of a control used by a mass update task
    ''' </summary>
    <Serializable()> _
    Public Class MassUpdateControl

#Region " Constructor "

        ''' <summary>
        ''' The only constructor, so every instance is given all three values up front; the
        ''' properties below can change them later.
        ''' </summary>
        Sub New(controlName As String, controlPrompt As String, controlBindToProperty As String)
            _controlName = controlName
            _controlPrompt = controlPrompt
            _controlBindToProperty = controlBindToProperty
        End Sub

#End Region

#Region " Properties "

        Private _controlName As String
        Public Property ControlName() As String
            Get
                Return _controlName
            End Get
            Set(ByVal Value As String)
                _controlName = Value
            End Set
        End Property


        Private _controlPrompt As String
        Public Property ControlPrompt() As String
            Get
                Return _controlPrompt
            End Get
            Set(ByVal Value As String)
                _controlPrompt = Value
            End Set
        End Property


        Private _controlBindToProperty As String
        Public Property ControlBindToProperty() As String
            Get
                Return _controlBindToProperty
            End Get
            Set(ByVal Value As String)
                _controlBindToProperty = Value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Defines the parameter control that will be rendered to the user for a property
    ''' </summary>
    <AttributeUsageAttribute(AttributeTargets.Property, AllowMultiple:=False)> Public Class MassUpdateParameterAttribute
        Inherits Attribute

#Region " Properties "

        ''' <summary>
        ''' Name of the control type to render; every constructor sets it.
        ''' </summary>
        Private _parameterControlTypeName As String
        Public ReadOnly Property ParameterControlTypeName() As String
            Get
                Return _parameterControlTypeName
            End Get
        End Property

        ''' <summary>
        ''' Stays Nothing unless the constructor taking a Type is used.
        ''' </summary>
        Private _lookupEnumerationType As Type = Nothing
        Public ReadOnly Property LookupEnumerationType() As Type
            Get
                Return _lookupEnumerationType
            End Get
        End Property

        ''' <summary>
        ''' Holds the enum's default value unless the segment-priority constructor sets it, so a
        ''' caller cannot tell "not given" apart from that default.
        ''' </summary>
        Private _segmentPriorityLevel As GeneralLedger.Segment.SegmentPriorityLevel = Nothing
        Public ReadOnly Property SegmentPriorityLevel() As GeneralLedger.Segment.SegmentPriorityLevel
            Get
                Return _segmentPriorityLevel
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Each constructor takes the control type name plus at most one extra, so an attribute
        ''' never carries both a lookup enumeration type and a segment priority level.
        ''' </summary>
        Public Sub New(ByVal parameterControlTypeName As String)
            _parameterControlTypeName = parameterControlTypeName
        End Sub

        Public Sub New(ByVal parameterControlTypeName As String, ByVal lookupEnumerationType As Type)
            _parameterControlTypeName = parameterControlTypeName
            _lookupEnumerationType = lookupEnumerationType
        End Sub

        Public Sub New(ByVal parameterControlTypeName As String, ByVal segmentPriorityLevel As GeneralLedger.Segment.SegmentPriorityLevel)
            _parameterControlTypeName = parameterControlTypeName
            _segmentPriorityLevel = segmentPriorityLevel
        End Sub

#End Region

    End Class

End Namespace
