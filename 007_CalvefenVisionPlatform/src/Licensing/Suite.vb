' Represents the licensed suite's name, level and description, and converts it to and from a Suite
' XML element. FromXml reads each child element when present and builds the object through a
' private constructor that leaves it clean. The property setters mark the suite dirty only when a
' value actually changes. ToXmlString writes the same element names that FromXml reads.
Imports System.Xml
Namespace Licensing

    ''' <summary>
    ''' Constains the named suite.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    <Serializable()>
    Public Class Suite
        Inherits SiteLicenseDataBase

        Private _Name As String = String.Empty
        ''' <summary>
        ''' Level defaults to 1 both here and in FromXml, so a new suite and one loaded without a
        ''' Level element agree.
        ''' </summary>
        Private _Level As Integer = 1
        Private _Description As String = String.Empty

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(value As String)
                ' Assigning the current value again leaves _IsDirty alone, so only real edits
                ' cause a save.
                If _Name.Equals(value) = False Then
                    _Name = value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property Level() As Integer
            Get
                Return _Level
            End Get
            Set(value As Integer)
                ' Setting Level from 1 to 1 keeps the suite clean; setting it from 1 to 2 marks it
                ' dirty.
                If _Level.Equals(value) = False Then
                    _Level = value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(value As String)
                If _Description.Equals(value) = False Then
                    _Description = value
                    _IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Loads the suite from XML node.
        ''' </summary>
        ''' <param name="ItemNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Function FromXml(ByVal ItemNode As XmlNode) As Suite

            ' A null node throws instead of yielding an empty suite. This includes the string
            ' overload when the XML has no /Suite root.
            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            Dim _suiteName As String = String.Empty
            Dim _suiteLevel As Integer = 1
            Dim _Description As String = String.Empty

            Dim _suiteData As XmlNode

            _suiteData = ItemNode.SelectSingleNode("Name/text()")
            If Not _suiteData Is Nothing Then _suiteName = _suiteData.Value

            _suiteData = ItemNode.SelectSingleNode("Level/text()")
            ' Non-numeric Level text makes Convert throw FormatException.
            If Not _suiteData Is Nothing Then _suiteLevel = Convert.ToInt32(_suiteData.Value)

            _suiteData = ItemNode.SelectSingleNode("Description/text()")
            If Not _suiteData Is Nothing Then _Description = _suiteData.Value

            Return New Suite(_suiteName, _suiteLevel, _Description)

        End Function

        ''' <summary>
        ''' Load suite from xml string
        ''' </summary>
        ''' <param name="XmlData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Function FromXml(ByVal XmlData As String) As Suite

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(XmlData)

            Return FromXml(xmlDoc.SelectSingleNode("/Suite"))

        End Function

        ''' <summary>
        ''' Gets a new suite object.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Function GetNewSuite() As Suite
            ' Returns a suite with an empty name, level 1 and an empty description, not marked
            ' dirty.
            Return New Suite
        End Function

        ''' <summary>
        ''' Default Constructor used by xml.
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <param name="Level"></param>
        ''' <param name="Description"></param>
        ''' <remarks></remarks>
        '''
        Private Sub New(ByVal Name As String, ByVal Level As Integer, ByVal Description As String)
            ' Assigns fields directly rather than through the properties, so loading does not set
            ' _IsDirty.
            _Name = Name
            _Level = Level
            _Description = Description
        End Sub

        ''' <summary>
        ''' Default Constructor.
        ''' </summary>
        ''' <remarks></remarks>
        '''
        Private Sub New()
        End Sub


        ''' <summary>
        ''' Serializes the suite object to XML
        ''' </summary>
        ''' <param name="xmlWriter"></param>
        ''' <remarks></remarks>
        '''
        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                .WriteStartElement("Suite")

                ' These element names must match the ones FromXml selects, or a saved suite
                ' reloads with defaults.
                .WriteElementString("Name", _Name)
                .WriteElementString("Level", _Level.ToString)
                .WriteElementString("Description", _Description)

                .WriteEndElement()

            End With


        End Sub

    End Class

End Namespace
