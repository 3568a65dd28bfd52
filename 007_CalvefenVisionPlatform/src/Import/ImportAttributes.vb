' Declares property-level attributes that import classes use to describe how each property is
' imported. Three of them have no members, so only their presence on a property can be detected.
' Two extend the DataAnnotations RequiredAttribute with a stricter emptiness test, and one of
' those applies only while the validated business object is new. ImportPropertyAttribute records
' the file column that a property maps to, plus optional lookup, enum, parent and fixed-value
' details, which are set through one of four constructors.
Imports System.Attribute
Imports System.ComponentModel.DataAnnotations

Namespace Import
    ''' <summary>
    ''' Has no members, so only its presence on a property can be detected, and AllowMultiple False
    ''' allows it once per property.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class IgnoreForUpdateAttribute
        Inherits System.Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class WarnPossibleTruncationAttribute
        Inherits System.Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class RequiredForUpdateAttribute
        Inherits System.ComponentModel.DataAnnotations.RequiredAttribute
        ''' <summary>
        ''' Treats null, an Integer of 0, and a string that is empty or all white space as missing,
        ''' while any other value passes, including other numeric types that hold 0. This class does
        ''' not override the context overload, so the base RequiredAttribute runs this check
        ''' whatever state the object is in.
        ''' </summary>
        Public Overrides Function IsValid(ByVal value As Object) As Boolean
            If value Is Nothing Then Return False
            If TypeOf value Is Integer Then Return CInt(value) <> 0
            Dim stringValue = TryCast(value, String)
            If stringValue IsNot Nothing Then Return stringValue.Trim().Length <> 0
            Return True
        End Function
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class RequiredForNewAttribute
        Inherits System.ComponentModel.DataAnnotations.RequiredAttribute
        ''' <summary>
        ''' Uses the same test as RequiredForUpdateAttribute, so 0 and blank strings fail; for
        ''' example "  " trims to length 0 and returns False.
        ''' </summary>
        Public Overrides Function IsValid(ByVal value As Object) As Boolean
            If value Is Nothing Then Return False
            If TypeOf value Is Integer Then Return CInt(value) <> 0
            Dim stringValue = TryCast(value, String)
            If stringValue IsNot Nothing Then

                ' If the string is empty or white space then it is not valid.
                If (stringValue.Trim().Length) = 0 Then
                    Return False
                End If

                ' The value is not null or white space, and is therefore
                ' valid.
                Return True
            End If
            Return True
        End Function
        ''' <summary>
        ''' Skips the check for objects that are already stored, so the value is required only on
        ''' creation. ObjectInstance must be a Csla.Core.BusinessBase, or DirectCast throws
        ''' InvalidCastException.
        ''' </summary>
        Protected Overloads Overrides Function IsValid(ByVal value As Object, ByVal validationContext As ValidationContext) As ValidationResult
            If Not DirectCast(validationContext.ObjectInstance, Csla.Core.BusinessBase).IsNew Then
                Return ValidationResult.Success
            Else
                ' The base path runs the one-argument IsValid above and, when it fails, builds the
                ' error result from the attribute's message.
                Return MyBase.IsValid(value, validationContext)
            End If
        End Function
    End Class

    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ImportDisplayOnlyAttribute
        Inherits System.Attribute

    End Class


    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ImportPropertyAttribute
        Inherits Attribute

        ''' <summary>
        ''' Says whether the mapped column belongs to the primary object or a secondary one; Primary
        ''' is the default in every constructor that does not take this value.
        ''' </summary>
        Enum PropertyParentType
            Primary = 1
            Secondary = 2
        End Enum
        Protected _ColumnName As String = ""
        Protected _LookupEditor As String = ""
        Protected _EnumType As Type = Nothing
        Protected _PropertyParent As PropertyParentType = PropertyParentType.Primary
        Protected _PropertyName As String = ""
        ''' <summary>
        ''' Has no initializer, so it stays Nothing unless a constructor sets it.
        ''' </summary>
        Protected _PropertyValue As Object

        Public Sub New(ColumnName As String,
                       Optional LookupEditor As String = "",
                       Optional EnumType As Type = Nothing,
                       Optional PropertyParent As PropertyParentType = PropertyParentType.Primary,
                       Optional PropertyName As String = "",
                       Optional PropertyValue As Object = Nothing)
            _ColumnName = ColumnName
            _LookupEditor = LookupEditor
            _EnumType = EnumType
            _PropertyParent = PropertyParent
            _PropertyName = PropertyName
            _PropertyValue = PropertyValue
        End Sub
        ''' <summary>
        ''' Four-argument form that names a target property and a fixed value; EnumType stays
        ''' Nothing and PropertyParent stays Primary from the field initializers.
        ''' </summary>
        Public Sub New(ColumnName As String,
                       LookupEditor As String,
                       PropertyName As String,
                       PropertyValue As Object)
            _ColumnName = ColumnName
            _LookupEditor = LookupEditor
            _PropertyName = PropertyName
            _PropertyValue = PropertyValue
        End Sub
        ''' <summary>
        ''' Sets only the column and the parent, so the lookup editor and property name keep their
        ''' empty-string defaults.
        ''' </summary>
        Public Sub New(ColumnName As String, PropertyParent As PropertyParentType)
            _ColumnName = ColumnName
            _PropertyParent = PropertyParent
        End Sub
        Public Sub New(ColumnName As String, LookupEditor As String, PropertyParent As PropertyParentType)
            _ColumnName = ColumnName
            _LookupEditor = LookupEditor
            _PropertyParent = PropertyParent
        End Sub
        ''' <summary>
        ''' Exposes the ColumnName constructor argument under a different name.
        ''' </summary>
        Public ReadOnly Property TableColumn As String
            Get
                Return _ColumnName
            End Get
        End Property
        Public ReadOnly Property LookupEditor As String
            Get
                Return _LookupEditor
            End Get
        End Property
        Public ReadOnly Property PropertyName As String
            Get
                Return _PropertyName
            End Get
        End Property
        Public ReadOnly Property PropertyValue As Object
            Get
                Return _PropertyValue
            End Get
        End Property
        ''' <summary>
        ''' EnumType and PropertyParent are the only settable properties, so they can also be given
        ''' as named arguments where the attribute is applied.
        ''' </summary>
        Public Property EnumType As System.Type
            Get
                Return _EnumType
            End Get
            Set(value As System.Type)
                _EnumType = value
            End Set
        End Property
        Public Property PropertyParent As PropertyParentType
            Get
                Return _PropertyParent
            End Get
            Set(value As PropertyParentType)
                _PropertyParent = value
            End Set
        End Property

    End Class
End Namespace
