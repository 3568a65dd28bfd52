' Holds the licensed modules as a list and maps the list to and from a Modules XML element whose
' children are Module elements. FromXml(XmlNode) turns each child node into a Module through
' Module.FromXml, and ToXmlString wraps each item's own output in one Modules element. IsDirty and
' Saved pass through to the items, so the list counts as changed when any module does.
Namespace Licensing
    <Serializable()> _
    Public Class Modules
        Inherits List(Of [Module])
        Implements ISiteLicenseData

        Friend Shared Function FromXml(ByVal ItemNode As Xml.XmlNode) As Modules
            ' A missing node yields Nothing rather than an empty list, so FromXml(String) on XML
            ' without a Modules root also returns Nothing.
            If ItemNode Is Nothing Then
                Return Nothing
            Else
                Dim _licModules As New Modules()

                Dim cNodes As Xml.XmlNodeList = ItemNode.ChildNodes
                ' Each child node goes to Module.FromXml in document order, with no check of its
                ' element name.
                For n As Integer = 0 To cNodes.Count - 1
                    _licModules.Add([Module].FromXml(cNodes(n)))
                Next
                Return _licModules
            End If
        End Function

        Friend Shared Function FromXml(ByVal XmlData As String) As Modules
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.LoadXml(XmlData)
            Return FromXml(xmlDoc.SelectSingleNode("/Modules"))
        End Function

        Friend Shared Function GetNewModulesList() As Modules
            Return New Modules()
        End Function

        Private Sub New()
            ' own class only
        End Sub

#Region " ISiteLicenseData "

        Friend ReadOnly Property IsDirty() As Boolean
            Get
                ' Stops at the first dirty module; an empty list is never dirty.
                For n As Integer = 0 To Me.Count - 1
                    If Me.Item(n).IsDirty Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property

        Friend Sub Saved() Implements ISiteLicenseData.Saved
            For n As Integer = 0 To Me.Count - 1
                Me.Item(n).Saved()
            Next
        End Sub

        Friend Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter) Implements ISiteLicenseData.ToXmlString
            With xmlWriter
                .WriteStartElement("Modules")
                For n As Integer = 0 To Me.Count - 1
                    Me.Item(n).ToXmlString(xmlWriter)
                Next
                .WriteEndElement()
            End With
        End Sub

#End Region

        ''' <summary>
        ''' Compares names by upper-casing both sides, so 'reports' matches a module named
        ''' 'Reports'; ModuleName must not be Nothing, or ToUpper throws.
        ''' </summary>
        Public Overloads Function Contains(ByVal ModuleName As String) As Boolean
            For Each _module As [Module] In Me
                If _module.Name.ToUpper = ModuleName.ToUpper Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
