' Represents one licensed module with a name, an integer level and a description, and maps it to
' and from a Module XML element. FromXml(String) loads a document and passes its /Module root to
' FromXml(XmlNode), which falls back to empty strings and level 1 for missing children.
' ToXmlString writes the same three elements back in the form FromXml reads. Each setter marks the
' instance dirty only when the value actually changes.
Namespace Licensing
    <Serializable()> _
    Public Class [Module]
        Inherits SiteLicenseDataBase

        Private _Name As String = String.Empty
        ''' <summary>
        ''' Level starts at 1, so neither a blank module from GetNewModule nor one read without a
        ''' Level child has level 0.
        ''' </summary>
        Private _Level As Integer = 1
        Private _Description As String = String.Empty

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                If Not _Name.Equals(Value) Then
                    _Name = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property Level() As Integer
            Get
                Return _Level
            End Get
            Set(ByVal Value As Integer)
                If Not _Level.Equals(Value) Then
                    _Level = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                If Not _Description.Equals(Value) Then
                    _Description = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        Friend Shared Function FromXml(ByVal ItemNode As System.Xml.XmlNode) As [Module]
            If ItemNode Is Nothing Then Throw New ArgumentNullException("The license data is null.")

            ' These locals shadow the fields of the same name, because a Shared method has no
            ' instance; their starting values match the field defaults.
            Dim _Name As String = String.Empty
            Dim _Level As Integer = 1
            Dim _Description As String = String.Empty

            Dim xmlChild As Xml.XmlNode = ItemNode.SelectSingleNode("Name/text()")
            If Not xmlChild Is Nothing Then _Name = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("Level/text()")
            ' Level text must parse as an Int32: '3' gives 3, '3.5' throws FormatException, and an
            ' empty Level element has no text node and keeps 1.
            If Not xmlChild Is Nothing Then _Level = Convert.ToInt32(xmlChild.Value)

            xmlChild = ItemNode.SelectSingleNode("Description/text()")
            If Not xmlChild Is Nothing Then _Description = xmlChild.Value

            Return New [Module](_Name, _Level, _Description)
        End Function

        Friend Shared Function FromXml(ByVal XmlData As String) As [Module]
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.LoadXml(XmlData)
            Return FromXml(xmlDoc.SelectSingleNode("/Module"))
        End Function

        Friend Shared Function GetNewModule() As [Module]
            Return New [Module]()
        End Function

        ''' <summary>
        ''' Assigns the fields directly rather than through the setters, so building a module does
        ''' not touch _IsDirty.
        ''' </summary>
        Private Sub New(ByVal Name As String, _
                        ByVal Level As Integer, _
                        ByVal Description As String)
            _Name = Name
            _Level = Level
            _Description = Description
        End Sub

        Private Sub New()
            'own class only
        End Sub

        ''' <summary>
        ''' Level is written with Integer.ToString, e.g. 3 becomes '3', which FromXml parses back to
        ''' 3.
        ''' </summary>
        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)
            With xmlWriter
                .WriteStartElement("Module")
                .WriteElementString("Name", _Name)
                .WriteElementString("Level", _Level.ToString)
                .WriteElementString("Description", _Description)
                .WriteEndElement()
            End With
        End Sub

    End Class

End Namespace
