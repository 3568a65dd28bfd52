' Defines the shared state of a licence constraint: a name, a description and a failure message,
' which each derived constraint fills in from its own constructor. Derived classes supply
' Validate, InvalidConstraintInfo and the two FromXml overloads. In each class shown, the string
' overload parses the text and passes the root node to the node overload. InValidMessage is worked
' out afresh on every read by running Validate, so each read repeats the check the derived class
' performs.
Namespace Licensing

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing
    ''' Class	 : ConstraintBase
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    '''   Base class implementation of the IConstraint interface. It does not implement
    '''   the Validate method and as such is not meant to be used directly, but through
    '''   one of its derived classes that adds this logic. 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public MustInherit Class ConstraintBase
        Inherits SiteLicenseDataBase
        Implements IConstraint


#Region " Member Variables "

        ''' <summary>
        ''' Derived constructors assign these three fields directly because the matching properties
        ''' are read-only; the base constructor first sets them to empty strings.
        ''' </summary>
        Protected Friend _Description As String
        Protected Friend _Name As String
        Protected Friend _InValidMessage As String

#End Region

#Region " IConstraint - Properties  "

        ''' <exclude /> 
        Protected Sub New()
            _Description = String.Empty
            _Name = String.Empty
            _InValidMessage = String.Empty
        End Sub
        

        ''' <exclude /> 
        Public ReadOnly Property Description() As String Implements IConstraint.Description
            Get

                Return _Description

            End Get
        End Property

        ''' <exclude /> 
        Public ReadOnly Property Name() As String Implements IConstraint.Name
            Get

                Return _Name

            End Get
        End Property

        ''' <exclude /> 
        Public ReadOnly Property InValidMessage() As String Implements IConstraint.InValidMessage

            Get

                ' Returns the stored message only while the constraint fails, and an empty string
                ' when it passes, so callers can test for empty text instead of calling Validate.
                ' Each read runs Validate again, which for the domain and SQL Server constraints
                ' means a fresh data portal call.
                If (Validate()) Then
                    Return String.Empty
                Else
                    Return _InValidMessage
                End If

            End Get
        End Property

#End Region

#Region "  IConstraint - Method Overrides  "

        ''' <exclude /> 
        Friend Overrides ReadOnly Property IsDirty() As Boolean
            Get
                ' Reports the dirty flag kept in SiteLicenseDataBase, which the derived setters
                ' raise only when a value actually changes.
                Return _IsDirty
            End Get
        End Property

        ''' <exclude /> 
        Friend Overrides Sub Saved()
            MyBase.Saved()
        End Sub

#End Region

#Region "  IConstraint - Abstract Definitions  "

        ''' <exclude /> 
        Public MustOverride ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint Implements IConstraint.InvalidConstraintInfo

        ''' <exclude /> 
        Friend MustOverride Function Validate() As Boolean Implements IConstraint.Validate

        ''' <exclude /> 
        Friend MustOverride Sub FromXml(ByVal XmlData As String)

        ''' <exclude /> 
        Friend MustOverride Sub FromXml(ByVal ItemNode As System.Xml.XmlNode)
#End Region

    End Class

End Namespace
