' Describes one field that a mass update can change: its business field name, its display name,
' the name of the control used to edit it, and optionally an enum value, a list of controls or a
' filter enum. The class is read-only and its constructor is private, so values are set once by
' the Friend factory overloads through LoadProperty and are only read afterwards. Each overload
' fills a different subset, so any property that overload skips keeps its default.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.MassUpdate

    <Serializable>
    Public Class PropertyDetail
        Inherits ReadOnlyBase(Of PropertyDetail)
        Implements IPropertyDetail

#Region " Properties "

        Private Shared ReadOnly _FieldNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.FieldName) ' used to identify property via business class field name
        Private Shared ReadOnly _ControlTypeNameProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(p) p.ControlTypeName) ' used to create the appropriate (win form) control
        Private Shared ReadOnly _FriendlyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.FriendlyName)
        ''' <summary>
        ''' EnumValue and FilterBy are separate slots typed as [Enum], so any enum type can be
        ''' stored; which one is filled depends on the factory overload used.
        ''' </summary>
        Private Shared ReadOnly _EnumValueProperty As PropertyInfo(Of [Enum]) = RegisterProperty(Of [Enum])(Function(c) c.EnumValue)
        Private Shared ReadOnly _massUpdateControl As PropertyInfo(Of List(Of MassUpdateControl)) = RegisterProperty(Of List(Of MassUpdateControl))(Function(p) p.MassUpdateControl)
        Private Shared ReadOnly _FilterByProperty As PropertyInfo(Of [Enum]) = RegisterProperty(Of [Enum])(Function(c) c.FilterBy)

#End Region

#Region " Property Accessors "

        Public ReadOnly Property FieldName As String Implements IPropertyDetail.FieldName
            Get
                Return GetProperty(_FieldNameProperty)
            End Get
        End Property

        Public ReadOnly Property ControlTypeName As String Implements IPropertyDetail.ControlTypeName
            Get
                Return GetProperty(_ControlTypeNameProperty)
            End Get
        End Property

        Public ReadOnly Property FriendlyName As String Implements IPropertyDetail.FriendlyName
            Get
                Return GetProperty(_FriendlyNameProperty)
            End Get
        End Property

        Public ReadOnly Property EnumValue As [Enum] Implements IPropertyDetail.EnumValue
            Get
                Return GetProperty(_EnumValueProperty)
            End Get
        End Property

        Public ReadOnly Property MassUpdateControl As List(Of MassUpdateControl)
            Get
                Return GetProperty(_massUpdateControl)
            End Get
        End Property
        Public ReadOnly Property FilterBy As [Enum] Implements IPropertyDetail.FilterBy
            Get
                Return GetProperty(_FilterByProperty)
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Private so that outside code builds instances through the shared factories.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Factory"

        ''' <summary>
        ''' Base factory that the enum and control-list overloads build on; it fills only the three
        ''' string values.
        ''' </summary>
        Friend Shared Function GetObject(fieldName As String, friendlyName As String, controlTypeName As String) As PropertyDetail
            Dim propertyDetail As New PropertyDetail
            propertyDetail.LoadProperty(_FieldNameProperty, fieldName)
            propertyDetail.LoadProperty(_FriendlyNameProperty, friendlyName)
            propertyDetail.LoadProperty(_ControlTypeNameProperty, controlTypeName)
            Return propertyDetail
        End Function

        Friend Shared Function GetObject(fieldName As String, friendlyName As String, controlTypeName As String, enumValue As [Enum]) As PropertyDetail
            Dim propertyDetail As New PropertyDetail
            ' Reuses the three-string factory, then adds the enum value to the object it returns.
            propertyDetail = GetObject(fieldName, friendlyName, controlTypeName)
            propertyDetail.LoadProperty(_EnumValueProperty, enumValue)
            Return propertyDetail
        End Function

        ''' <summary>
        ''' The control type name comes from the first control, so at least one must be passed; an
        ''' empty array fails at index 0. Example: passing controls A and B stores A.ControlName as
        ''' ControlTypeName and a list holding A and B.
        ''' </summary>
        Friend Shared Function GetObject(fieldName As String, friendlyName As String, ParamArray massUpdateControlList As MassUpdateControl()) As PropertyDetail
            Dim propertyDetail As New PropertyDetail
            propertyDetail = GetObject(fieldName, friendlyName, massUpdateControlList(0).ControlName)
            ' Copies into a fresh list so the stored list is not the caller's array.
            Dim newMassUpdateControlList As New List(Of MassUpdateControl)
            For Each control As MassUpdateControl In massUpdateControlList
                newMassUpdateControlList.Add(control)
            Next
            propertyDetail.LoadProperty(_massUpdateControl, newMassUpdateControlList)
            Return propertyDetail
        End Function


        ''' <summary>
        ''' Loads all four values directly rather than through the base factory; the
        ''' AnalysisCodeFilterType parameter type selects this overload, and the value is stored as
        ''' [Enum] in FilterBy.
        ''' </summary>
        Friend Shared Function GetObject(ByVal FieldName As String, ByVal FriendlyName As String, ByVal ControlTypeName As String, ByVal FilterBy As AnalysisCodeFilterType) As PropertyDetail

            Dim propertyDetail As New PropertyDetail()
            propertyDetail.LoadProperty(PropertyDetail._FieldNameProperty, FieldName)
            propertyDetail.LoadProperty(PropertyDetail._FriendlyNameProperty, FriendlyName)
            propertyDetail.LoadProperty(PropertyDetail._ControlTypeNameProperty, ControlTypeName)
            propertyDetail.LoadProperty(PropertyDetail._FilterByProperty, FilterBy)

            Return propertyDetail

        End Function

        ''' <summary>
        ''' Same as the overload above but for SortCodeFilterType; both write the same FilterBy
        ''' slot, so code that needs to tell them apart must check the enum's type.
        ''' </summary>
        Friend Shared Function GetObject(ByVal FieldName As String, ByVal FriendlyName As String, ByVal ControlTypeName As String, ByVal FilterBy As SortCodeFilterType) As PropertyDetail

            Dim propertyDetail As New PropertyDetail()
            propertyDetail.LoadProperty(PropertyDetail._FieldNameProperty, FieldName)
            propertyDetail.LoadProperty(PropertyDetail._FriendlyNameProperty, FriendlyName)
            propertyDetail.LoadProperty(PropertyDetail._ControlTypeNameProperty, ControlTypeName)
            propertyDetail.LoadProperty(PropertyDetail._FilterByProperty, FilterBy)

            Return propertyDetail

        End Function

#End Region

    End Class

End Namespace
