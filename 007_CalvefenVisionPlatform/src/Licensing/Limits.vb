' Holds the user and company counts of a site license and converts them to and from a Limits XML
' element. FromXml(String) loads a document and passes its /Limits root to FromXml(XmlNode), which
' reads each count from its child element's text and falls back to 0 when it is absent.
' ToXmlString writes the same element names back, so its output reads back to equal counts.
Namespace Licensing
    <Serializable()> _
    Public Class Limits
        Inherits SiteLicenseDataBase

        Private _NumberOfCompanies As Integer

        Public Property NumberOfCompanies() As Integer
            Get
                Return _NumberOfCompanies
            End Get
            Set(ByVal value As Integer)
                _NumberOfCompanies = value
            End Set
        End Property

        Private _NumberOfUsers As Integer = 0

        Public Property NumberOfUsers() As Integer
            Get
                Return _NumberOfUsers
            End Get
            Set(ByVal Value As Integer)
                ' Only a different value sets _IsDirty, so assigning 5 over an existing 5 leaves
                ' the flag as it was.
                If Not _NumberOfUsers.Equals(Value) Then
                    _NumberOfUsers = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each count must be decimal Int32 text: a missing child or an empty element such as
        ''' &lt;NumberOfUsers/&gt; leaves it at 0, while text such as 'ten' makes Convert.ToInt32
        ''' throw FormatException.
        ''' </summary>
        Friend Shared Function FromXml(ByVal ItemNode As Xml.XmlNode) As Limits
            If ItemNode Is Nothing Then Throw New ArgumentNullException("The license data is empty.")
            Dim xmlChild As Xml.XmlNode
            Dim userCount As Integer = 0
            Dim companyCount As Integer = 0

            xmlChild = ItemNode.SelectSingleNode("NumberOfUsers/text()")
            If Not xmlChild Is Nothing Then userCount = Convert.ToInt32(xmlChild.Value)

            xmlChild = ItemNode.SelectSingleNode("NumberOfCompanies/text()")
            If Not xmlChild Is Nothing Then companyCount = Convert.ToInt32(xmlChild.Value)

            Return New Limits(userCount, companyCount)
        End Function

        Friend Shared Function FromXml(ByVal XmlData As String) As Limits
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.LoadXml(XmlData)
            ' If the root element is not named Limits, SelectSingleNode returns Nothing and the
            ' node overload throws ArgumentNullException.
            Return FromXml(xmlDoc.SelectSingleNode("/Limits"))
        End Function

        ''' <summary>
        ''' Both counts start at 0 here, the Integer default.
        ''' </summary>
        Friend Shared Function GetNewLimits() As Limits
            Return New Limits()
        End Function

        Private Sub New()
            'own class only
        End Sub

        Public Sub New(ByVal NumberOfUsers As Integer, _
                        ByVal NumberOfCompanies As Integer)
            _NumberOfUsers = NumberOfUsers
            _NumberOfCompanies = NumberOfCompanies
        End Sub

        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)
            With xmlWriter
                .WriteStartElement("Limits")
                .WriteElementString("NumberOfUsers", _NumberOfUsers.ToString)
                .WriteElementString("NumberOfCompanies", _NumberOfCompanies.ToString)
                .WriteEndElement()
            End With
        End Sub

    End Class

End Namespace
