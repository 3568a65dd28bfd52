' Describes the vendor that issued the licence as four text fields, and converts it to and from an
' Issuer XML element. FromXml gathers the values into locals and passes them to a private
' constructor. Loading therefore assigns the fields directly and runs none of the dirty-tracking
' setters. GetNewIssuer returns an empty instance. The public setters raise the inherited dirty
' flag only when a value changes.
Imports System.Security.Cryptography
Imports System.Xml

Namespace Licensing

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing
    ''' Class	 : Issuer
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Represents the XSL issuer or vendor.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class Issuer
        Inherits SiteLicenseDataBase


#Region " Issuer - Member Variables "

        ''' <summary>
        ''' The fields start empty so a new issuer's setters have a value to compare against.
        ''' </summary>
        Private _CompanyName As String = String.Empty
        Private _IssuingPerson As String = String.Empty
        Private _ContactEmail As String = String.Empty
        Private _CompanyUrl As String = String.Empty

#End Region

#Region " Issuer - Public Properties "

        ''' <summary>
        '''   Gets or sets the issuing company name. 
        ''' </summary>
        ''' 
        ''' <value>A company name string.</value>
        ''' 
        Public Property CompanyName() As String
            Get

                Return _CompanyName

            End Get
            Set(ByVal Value As String)

                ' Each setter here follows the same rule: assigning the current value leaves
                ' _IsDirty unchanged.
                If _CompanyName.Equals(Value) = False Then
                    _CompanyName = Value
                    _IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the issuing company contact name. 
        ''' </summary>
        ''' 
        ''' <value>A contact name string.</value>
        ''' 
        Public Property IssuingPerson() As String
            Get
                Return _IssuingPerson
            End Get
            Set(ByVal Value As String)

                If _IssuingPerson.Equals(Value) = False Then
                    _IssuingPerson = Value
                    _IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the issuing contact email address. 
        ''' </summary>
        ''' 
        ''' <value>A email address string.</value>
        ''' 
        Public Property ContactEmail() As String
            Get
                Return _ContactEmail
            End Get
            Set(ByVal Value As String)

                If _ContactEmail.Equals(Value) = False Then
                    _ContactEmail = Value
                    _IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        '''   Gets or sets the issuing company url. 
        ''' </summary>
        ''' 
        ''' <value>A url string.</value>
        ''' 
        Public Property CompanyUrl() As String
            Get
                Return _CompanyUrl
            End Get
            Set(ByVal Value As String)

                If _CompanyUrl.Equals(Value) = False Then
                    _CompanyUrl = Value
                    _IsDirty = True
                End If

            End Set
        End Property

#End Region

#Region "  Public Design Time Members "

        ''' <exclude /> 
        Friend Shared Function FromXml( _
                ByVal ItemNode As XmlNode) As Issuer

            If ItemNode Is Nothing Then
                ' A missing node ends in ArgumentNullException, including when a document's root
                ' is not Issuer.
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' Create a new Issuer object.
            Dim sCompanyName As String = String.Empty
            ' Each local starts empty and keeps that value when its element is absent or has no
            ' text, matching the initial field values.
            Dim sIssuingPerson As String = String.Empty
            Dim sContactEmail As String = String.Empty
            Dim sCompanyUrl As String = String.Empty

            ' Get the company name.
            Dim propertyNode As XmlNode = ItemNode.SelectSingleNode("CompanyName/text()")

            If propertyNode IsNot Nothing Then
                sCompanyName = propertyNode.Value
            End If

            ' Get the issuing contacts name.
            propertyNode = ItemNode.SelectSingleNode("IssuingPerson/text()")

            If propertyNode IsNot Nothing Then
                sIssuingPerson = propertyNode.Value
            End If

            ' Get the issuing companys email address.
            propertyNode = ItemNode.SelectSingleNode("ContactEmail/text()")

            If propertyNode IsNot Nothing Then
                sContactEmail = propertyNode.Value
            End If

            ' Get the issuing companys url.
            propertyNode = ItemNode.SelectSingleNode("CompanyUrl/text()")

            If propertyNode IsNot Nothing Then
                sCompanyUrl = propertyNode.Value
            End If

            ' The private constructor writes the fields directly, so nothing on this path sets
            ' _IsDirty.
            Return New Issuer(sCompanyName, sIssuingPerson, sContactEmail, sCompanyUrl)

        End Function

        ''' <summary>
        ''' Public entry point from text; the root element must be Issuer.
        ''' </summary>
        Public Shared Function FromXml( _
                ByVal XmlData As String) As Issuer

            ' Load the XML data into the document object.
            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)

            Return Issuer.FromXml(doc.SelectSingleNode("/Issuer"))

        End Function

        ''' <exclude /> 
        Friend Shared Function GetNewIssuer() As Issuer

            Return New Issuer

        End Function

        Private Sub New( _
        ByVal CompanyName As String, _
        ByVal IssuingPerson As String, _
        ByVal ContactEmail As String, _
        ByVal CompanyUrl As String)

            MyBase.New()
            _CompanyName = CompanyName
            _IssuingPerson = IssuingPerson
            _ContactEmail = ContactEmail
            _CompanyUrl = CompanyUrl

        End Sub

        ''' <summary>
        ''' Leaves every field at its empty initial value; GetNewIssuer uses it.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <exclude /> 
        Friend Overrides Sub ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                ' These element names match the ones FromXml selects, and empty values are still
                ' written as empty elements.
                .WriteStartElement("Issuer")
                .WriteElementString("CompanyName", _CompanyName)
                .WriteElementString("IssuingPerson", _IssuingPerson)
                .WriteElementString("ContactEmail", _ContactEmail)
                .WriteElementString("CompanyUrl", _CompanyUrl)
                .WriteEndElement()

            End With

        End Sub

#End Region

    End Class

End Namespace
