Imports System.Xml
Namespace Licensing

    ''' <summary>
    ''' Keeps the list of Modules.
    ''' </summary>
    ''' <remarks></remarks>
    '''
    <Serializable()>
    Public Class ThirdPartyModules
        Inherits System.Collections.Generic.List(Of ThirdPartyModule)
        Implements ISiteLicenseData


        ''' <summary>
        ''' Loads Moduless from XML
        ''' </summary>
        ''' <param name="ItemNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        '''
        Friend Shared Function FromXml(ByVal ItemNode As XmlNode) As ThirdPartyModules

            ' A missing ThirdPartyModules node gives Nothing, not an empty list, so callers need
            ' to check for Nothing.
            If ItemNode Is Nothing Then
                Return Nothing
            Else

                Dim _items As New ThirdPartyModules

                ' Every child node becomes a module. A comment among the children loads as a
                ' module with default values, because none of its lookups find anything.
                Dim _modulesList As XmlNodeList = ItemNode.ChildNodes

                For _modules As Integer = 0 To _modulesList.Count - 1
                    _items.Add(ThirdPartyModule.FromXml(_modulesList(_modules)))
                Next

                Return _items

            End If

        End Function

        ''' <summary>
        ''' Load Moduless from xml string
        ''' </summary>
        ''' <param name="XmlData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        '''
        Friend Shared Function FromXml(ByVal XmlData As String) As ThirdPartyModules

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(XmlData)

            Return FromXml(xmlDoc.SelectSingleNode("/ThirdPartyModules"))

        End Function

        ''' <summary>
        ''' Gets a new Modules collection.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        '''
        Friend Shared Function GetNewThirdPartyModulesList() As ThirdPartyModules
            Return New ThirdPartyModules
        End Function

        ''' <summary>
        ''' Default Constructor.
        ''' </summary>
        ''' <remarks></remarks>
        '''
        Private Sub New()
            'Empty Constructor.
        End Sub


        ''' <summary>
        ''' The list is dirty if any item is dirty. Adding or removing items does not count, since
        ''' only the item flags are checked.
        ''' </summary>
        Friend ReadOnly Property IsDirty() As Boolean
            Get
                For c As Integer = 0 To Me.Count - 1
                    If Me(c).IsDirty Then Return True
                Next
                Return False
            End Get
        End Property

        Friend Sub Saved() Implements ISiteLicenseData.Saved
            For c As Integer = 0 To Me.Count - 1
                Me(c).Saved()
            Next
        End Sub

        ''' <summary>
        ''' Serializes the Moduless list to XML
        ''' </summary>
        ''' <param name="xmlWriter"></param>
        ''' <remarks></remarks>
        '''
        Friend Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter) Implements ISiteLicenseData.ToXmlString
            With xmlWriter
                ' An empty list still writes the ThirdPartyModules element. That element reads
                ' back as an empty list, not Nothing.
                .WriteStartElement("ThirdPartyModules")
                For m As Integer = 0 To Me.Count - 1
                    Me(m).ToXmlString(xmlWriter)
                Next
                .WriteEndElement()
            End With
        End Sub

    End Class

End Namespace
