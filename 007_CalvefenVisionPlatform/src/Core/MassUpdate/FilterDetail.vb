Imports Csla

Namespace Core.MassUpdate

    ''' <summary>
    ''' Describes a filter used by a mass update task
    ''' </summary>
    <Serializable> Public Class FilterDetail
        Inherits Csla.ReadOnlyBase(Of FilterDetail)
        Implements IFilterDetail

#Region " Shared Constructors "

        ''' <summary>
        ''' Creates a new instance of the <see cref="FilterDetail"/> class
        ''' </summary>
        ''' <param name="filterName">Name assigned to this filter</param>
        ''' <param name="controlTypeName">Name of the control type to render with</param>
        ''' <param name="editValueName">Typically the property name to bind the control to</param>
        ''' <returns>Populated <see cref="FilterDetail"/> object</returns>
        Friend Shared Function GetObject(filterName As String, controlTypeName As String, editValueName As String) As FilterDetail
            ' ReadOnlyBase exposes no setters, so values are placed with LoadProperty. Because the
            ' constructor is private and GetObject is Friend, instances can be created only within
            ' this assembly.
            Dim newFilterDetail As New FilterDetail
            newFilterDetail.LoadProperty(_FilterNameProperty, filterName)
            newFilterDetail.LoadProperty(_ControlTypeName, controlTypeName)
            newFilterDetail.LoadProperty(_EditValueNameProperty, editValueName)
            ' This overload always leaves EnumValue as Nothing, so callers must test for Nothing
            ' before using it.
            newFilterDetail.LoadProperty(_EnumValue, Nothing)

            Return newFilterDetail

        End Function

        ''' <summary>
        ''' Creates a new instance of the <see cref="FilterDetail"/> class
        ''' </summary>
        ''' <param name="filterName">Name assigned to this filter</param>
        ''' <param name="controlTypeName">Name of the control type to render with</param>
        ''' <param name="editValueName">Typically the property name to bind the control to</param>
        ''' <param name="enumValue">Used to supplement the filters control rendering and will complement the display of the control</param>
        ''' <returns>Populated <see cref="FilterDetail"/> object</returns>
        Friend Shared Function GetObject(filterName As String, controlTypeName As String, editValueName As String, enumValue As [Enum]) As FilterDetail
            ' Builds on the three-argument overload and then replaces EnumValue. Passing Nothing
            ' gives the same result as that overload.
            Dim newFilterDetail As FilterDetail = GetObject(filterName, controlTypeName, editValueName)
            newFilterDetail.LoadProperty(_EnumValue, enumValue)

            Return newFilterDetail
        End Function

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Registered properties are stored in the field manager, so their values travel with the
        ''' object whenever it is serialized.
        ''' </summary>
        Private Shared ReadOnly _FilterNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.FilterName)
        ''' <summary>
        ''' Name assigned to this filter
        ''' </summary>
        ''' <value>String value, will be unique</value>
        ''' <returns>String value, will be unique</returns>
        ReadOnly Property FilterName As String Implements IFilterDetail.FilterName
            Get
                Return GetProperty(_FilterNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _ControlTypeName As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.ControlTypeName)
        ''' <summary>
        ''' Name of the control type to render with
        ''' </summary>
        ''' <value>Static reference to a <see cref="Type.Name"/> property</value>
        ''' <returns>Static reference to a <see cref="Type.Name"/> property</returns>
        ReadOnly Property ControlTypeName As String Implements IFilterDetail.ControlTypeName
            Get
                Return GetProperty(_ControlTypeName)
            End Get
        End Property

        Private Shared ReadOnly _EditValueNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EditValueName)
        ''' <summary>
        ''' Typically the property name to bind the control to
        ''' </summary>
        ''' <value>Name of the property to bind to</value>
        ''' <returns>Name of the property to bind to</returns>
        ReadOnly Property EditValueName As String Implements IFilterDetail.EditValueName
            Get
                Return GetProperty(_EditValueNameProperty)
            End Get
        End Property


        Private Shared ReadOnly _EnumValue As PropertyInfo(Of [Enum]) = RegisterProperty(Of [Enum])(Function(f) f.EnumValue)
        ''' <summary>
        ''' Used to supplement the filters control rendering and will complement the display of the control
        ''' </summary>
        ''' <value>Value built from the selection of the filter</value>
        ''' <returns>Value built from the selection of the filter</returns>
        Public ReadOnly Property EnumValue() As [Enum] Implements IFilterDetail.EnumValue
            Get
                Return GetProperty(_EnumValue)
            End Get
        End Property

#End Region

#Region " Private Constructors "

        Private Sub New()

        End Sub

#End Region

    End Class

End Namespace
