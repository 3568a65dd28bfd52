' Provides the shared name, description and integer level of a licensed feature. Its setters raise
' the inherited dirty flag only on a real change. Derived feature classes supply both FromXml
' overloads and the XML writer. Features rebuilds them from their stored type name and calls the
' node overload on each one.
Namespace Licensing

    ''' <summary>
    '''   Base class implementation of the IFeature interface. It is not meant to be
    '''   used directly, but through one of its derived feature types.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class FeatureBase
        Inherits SiteLicenseDataBase
        Implements IFeature

#Region " Member Variables "

        ''' <summary>
        ''' Protected Friend, so derived readers can load values straight into these fields without
        ''' going through the setters, which leaves the dirty flag alone.
        ''' </summary>
        Protected Friend _Description As String
        Protected Friend _Name As String
        Protected Friend _Level As Integer

#End Region

#Region " IFeature - Properties  "

        ''' <exclude /> 
        Protected Sub New()
            ' The strings start empty so the setters' Equals calls have an object to call on.
            _Description = String.Empty
            _Name = String.Empty
            _Level = 0
        End Sub

        ''' <exclude /> 
        Public Property Description() As String Implements IFeature.Description
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                If _Description.Equals(Value) = False Then
                    _Description = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        ''' <exclude /> 
        Public Property Name() As String Implements IFeature.Name
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                If _Name.Equals(Value) = False Then
                    _Name = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        ''' <exclude /> 
        Public Property Level() As Integer Implements IFeature.Level
            Get
                Return _Level
            End Get
            Set(ByVal Value As Integer)
                ' Level is compared with Equals on the integer, so setting the same number leaves
                ' the object clean.
                If _Level.Equals(Value) = False Then
                    _Level = Value
                    _IsDirty = True
                End If
            End Set
        End Property

#End Region

#Region "  IFeature - Method Overrides  "

        ''' <exclude /> 
        Friend Overrides ReadOnly Property IsDirty() As Boolean
            Get
                Return _IsDirty
            End Get
        End Property

        ''' <exclude /> 
        Friend Overrides Sub Saved()
            ' Forwards to SiteLicenseDataBase, which owns the dirty flag; Features.Saved calls
            ' this for each feature in turn.
            MyBase.Saved()
        End Sub

        ''' <exclude /> 
        Friend MustOverride Sub FromXml(ByVal XmlData As String)

        ''' <exclude /> 
        Friend MustOverride Sub FromXml(ByVal ItemNode As System.Xml.XmlNode)

#End Region

    End Class

End Namespace
