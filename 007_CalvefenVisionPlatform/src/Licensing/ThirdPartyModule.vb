' Describes one externally supplied module by name, level and description, and converts it to and
' from a ThirdPartyModule XML element. The ThirdPartyModules collection calls FromXml once per
' child node and ToXmlString once per item, so this type defines the per-module format inside that
' list. Loading goes through a private constructor that leaves the object clean. Setters raise
' _IsDirty only on a real change, which the collection's IsDirty then reports.
Imports System.Xml
Namespace Licensing

    ''' <summary>
    ''' Consists of an external vendor provided
    ''' module which is independant from the core product
    ''' </summary>
    ''' 
    <Serializable()>
    Public Class ThirdPartyModule
        Inherits SiteLicenseDataBase

        Private _Name As String = String.Empty
        ''' <summary>
        ''' Default level is 1, matching what FromXml uses when no Level element exists.
        ''' </summary>
        Private _Level As Integer = 1
        Private _Description As String = String.Empty

        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(value As String)
                ' The Equals check guards the dirty flag, so re-assigning an unchanged value does
                ' not trigger a save.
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
                ' Setting Level from 1 to 1 keeps the module clean; setting it from 1 to 3 marks
                ' it dirty.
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
        ''' Loads the Module from XML node.
        ''' </summary>
        ''' <param name="ItemNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        '''
        Friend Shared Function FromXml(ByVal ItemNode As XmlNode) As ThirdPartyModule

            ' A null node throws. This also covers the string overload when the XML has no
            ' /ThirdPartyModule root.
            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' Any node passed in becomes a module whatever its name. Missing Name, Level or
            ' Description elements fall back to these defaults.
            Dim _moduleName As String = String.Empty
            Dim _moduleLevel As Integer = 1
            Dim _Description As String = String.Empty

            Dim _moduleData As XmlNode

            _moduleData = ItemNode.SelectSingleNode("Name/text()")
            If Not _moduleData Is Nothing Then _moduleName = _moduleData.Value

            _moduleData = ItemNode.SelectSingleNode("Level/text()")
            ' Non-numeric Level text makes Convert throw FormatException.
            If Not _moduleData Is Nothing Then _moduleLevel = Convert.ToInt32(_moduleData.Value)

            _moduleData = ItemNode.SelectSingleNode("Description/text()")
            If Not _moduleData Is Nothing Then _Description = _moduleData.Value

            Return New ThirdPartyModule(_moduleName, _moduleLevel, _Description)

        End Function

        ''' <summary>
        ''' Load Module from xml string
        ''' </summary>
        ''' <param name="XmlData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        '''
        Friend Shared Function FromXml(ByVal XmlData As String) As ThirdPartyModule

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(XmlData)

            Return FromXml(xmlDoc.SelectSingleNode("/ThirdPartyModule"))

        End Function

        ''' <summary>
        ''' Gets a new Module object.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        '''
        Friend Shared Function GetNewThirdPartyModule() As ThirdPartyModule
            ' Returns a module with an empty name, level 1 and an empty description, not marked
            ' dirty.
            Return New ThirdPartyModule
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
            ' Direct field assignment keeps a loaded module clean.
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
        ''' Serializes the module object to XML
        ''' </summary>
        ''' <param name="xmlWriter"></param>
        ''' <remarks></remarks>
        '''
        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                .WriteStartElement("ThirdPartyModule")

                ' These element names mirror the ones read in FromXml, so a written module reloads
                ' with the same values.
                .WriteElementString("Name", _Name)
                .WriteElementString("Level", _Level.ToString)
                .WriteElementString("Description", _Description)

                .WriteEndElement()

            End With

        End Sub

    End Class

End Namespace
