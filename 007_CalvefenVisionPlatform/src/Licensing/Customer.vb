' Holds the licensed customer's company and contact details, one string field for each plus an
' integer id, and moves them to and from a Customer XML element. The constructor is private, so
' instances come only from the shared factories. GetNewCustomer gives an empty record, and FromXml
' fills one from a node or from a whole document. Each setter raises the inherited dirty flag only
' when the value actually changes. Several XML element names carry a Company prefix and so differ
' from the property names; FromXml and ToXmlString must use the same names.
Imports System.Xml

Namespace Licensing

    ''' <summary>
    ''' Represents the certificate licensed customer.
    ''' </summary>
    <Serializable()> _
    Public Class Customer
        Inherits SiteLicenseDataBase

#Region " Member Variables "

        ''' <summary>
        ''' Every string field starts empty rather than Nothing, so each setter can call Equals on
        ''' the stored value.
        ''' </summary>
        Private _CompanyName As String = String.Empty

        Private _street As String = String.Empty

        Private _city As String = String.Empty

        Private _state As String = String.Empty

        Private _postCode As String = String.Empty

        Private _country As String = String.Empty

        Private _phoneNumber As String = String.Empty

        Private _faxNumber As String = String.Empty

        Private _ContactPerson As String = String.Empty

        Private _ContactEmail As String = String.Empty

        Private _CompanyUrl As String = String.Empty

        ''' <summary>
        ''' Zero is the value kept when the XML has no CustomerId element.
        ''' </summary>
        Private _customerId As Integer = 0

#End Region

#Region " Public Properties "

        Public Property CompanyName() As String

            Get
                Return _CompanyName
            End Get

            Set(ByVal Value As String)
                
                ' Every setter below follows the same pattern: an unchanged value leaves _IsDirty
                ' untouched.
                If _CompanyName.Equals(Value) = False Then
                    _CompanyName = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property Street() As String

            Get
                Return _street
            End Get

            Set(ByVal Value As String)

                If _street.Equals(Value) = False Then
                    _street = Value
                    _IsDirty = True
                End If

            End Set

        End Property

        Public Property City() As String

            Get
                Return _city
            End Get

            Set(ByVal Value As String)
                
                If _city.Equals(Value) = False Then
                    _city = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property State() As String

            Get
                Return _state
            End Get

            Set(ByVal Value As String)
                
                If _state.Equals(Value) = False Then
                    _state = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property PostCode() As String

            Get
                Return _postCode
            End Get

            Set(ByVal Value As String)
                
                If _postCode.Equals(Value) = False Then
                    _postCode = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property Country() As String

            Get
                Return _country
            End Get

            Set(ByVal Value As String)
                
                If _country.Equals(Value) = False Then
                    _country = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property PhoneNumber() As String

            Get
                Return _phoneNumber
            End Get

            Set(ByVal Value As String)
                
                If _phoneNumber.Equals(Value) = False Then
                    _phoneNumber = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property FaxNumber() As String

            Get
                Return _faxNumber
            End Get

            Set(ByVal Value As String)
                
                If _faxNumber.Equals(Value) = False Then
                    _faxNumber = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

        Public Property ContactPerson() As String

            Get
                Return _ContactPerson
            End Get

            Set(ByVal Value As String)
                
                If _ContactPerson.Equals(Value) = False Then
                    _ContactPerson = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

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

        Public Property CustomerId() As Integer

            Get
                Return _customerId
            End Get

            Set(ByVal Value As Integer)
                
                ' Integers are compared with <>, so setting 0 on a fresh customer changes nothing
                ' and does not mark it dirty.
                If _customerId <> Value Then
                    _customerId = Value
                    _IsDirty = True
                End If
                
            End Set

        End Property

#End Region

#Region "  Public Design Time Members "

        ''' <exclude /> 
        Friend Shared Function FromXml(ByVal ItemNode As XmlNode) As Customer

            ' Unlike Features.FromXml, a missing node is an error here rather than a Nothing
            ' result.
            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' The private constructor can be used here because this shared function belongs to the
            ' class.
            Dim customer As New Customer

            ' Get the Company Name.
            Dim propertyNode As XmlNode = ItemNode.SelectSingleNode("CompanyName/text()")

            If propertyNode IsNot Nothing Then
                ' Company name and street go straight into the fields. The remaining values go
                ' through the public setters, which set _IsDirty whenever a value read differs
                ' from the empty default.
                customer._CompanyName = propertyNode.Value
            End If

            ' Get the Company Street.
            propertyNode = ItemNode.SelectSingleNode("CompanyStreet/text()")

            If propertyNode IsNot Nothing Then
                ' The element is named CompanyStreet, not Street; ToXmlString writes the same
                ' name.
                customer._street = propertyNode.Value
            End If

            ' Get the Company City.
            propertyNode = ItemNode.SelectSingleNode("CompanyCity/text()")

            If propertyNode IsNot Nothing Then
                customer.City = propertyNode.Value
            End If

            ' Get the Company State.
            propertyNode = ItemNode.SelectSingleNode("CompanyState/text()")

            If propertyNode IsNot Nothing Then
                customer.State = propertyNode.Value
            End If

            ' Get the Company PostCode.
            propertyNode = ItemNode.SelectSingleNode("CompanyPostCode/text()")

            If propertyNode IsNot Nothing Then
                customer.PostCode = propertyNode.Value
            End If

            ' Get the Company Country.
            propertyNode = ItemNode.SelectSingleNode("CompanyCountry/text()")

            If propertyNode IsNot Nothing Then
                customer.Country = propertyNode.Value
            End If

            ' Get the Company Phone Number.
            propertyNode = ItemNode.SelectSingleNode("CompanyPhoneNumber/text()")

            If propertyNode IsNot Nothing Then
                customer.PhoneNumber = propertyNode.Value
            End If

            ' Get the Company Fax Number.
            propertyNode = ItemNode.SelectSingleNode("CompanyFaxNumber/text()")

            If propertyNode IsNot Nothing Then
                customer.FaxNumber = propertyNode.Value
            End If

            ' Get the Contact Person.
            propertyNode = ItemNode.SelectSingleNode("ContactPerson/text()")

            If propertyNode IsNot Nothing Then
                customer.ContactPerson = propertyNode.Value
            End If

            ' Get the Contact Email.
            propertyNode = ItemNode.SelectSingleNode("ContactEmail/text()")

            If propertyNode IsNot Nothing Then
                customer.ContactEmail = propertyNode.Value
            End If

            ' Get the Company Url.
            propertyNode = ItemNode.SelectSingleNode("CompanyUrl/text()")

            If propertyNode IsNot Nothing Then
                customer.CompanyUrl = propertyNode.Value
            End If

            ' Get the CustomerId.
            propertyNode = ItemNode.SelectSingleNode("CustomerId/text()")

            If propertyNode IsNot Nothing Then
                ' Convert.ToInt32 throws FormatException or OverflowException on text that is not
                ' a 32-bit integer, so one bad id stops the whole load.
                customer.CustomerId = Convert.ToInt32(propertyNode.Value)
            End If

            Return customer

        End Function

        ''' <exclude /> 
        Friend Shared Function FromXml(ByVal XmlData As String) As Customer

            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)

            ' The document root must be Customer. Any other root gives Nothing here, and the node
            ' overload then throws ArgumentNullException.
            Return Customer.FromXml(doc.SelectSingleNode("/Customer"))

        End Function

        ''' <exclude /> 
        Friend Shared Function GetNewCustomer() As Customer

            ' The new customer has every string empty and an id of 0.
            Return New Customer()

        End Function

        ''' <summary>
        ''' Private, so code outside the class must use GetNewCustomer or FromXml.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <exclude /> 
        Friend Overrides Sub ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                ' All twelve values are written every time, empty strings included. An empty field
                ' becomes an empty element, and FromXml then finds no text node and keeps the
                ' empty default.
                .WriteStartElement("Customer")
                .WriteElementString("CompanyName", _CompanyName)
                .WriteElementString("CompanyStreet", _street)
                .WriteElementString("CompanyCity", _city)
                .WriteElementString("CompanyState", _state)
                .WriteElementString("CompanyPostCode", _postCode)
                .WriteElementString("CompanyCountry", _country)
                .WriteElementString("CompanyPhoneNumber", _phoneNumber)
                .WriteElementString("CompanyFaxNumber", _faxNumber)
                .WriteElementString("ContactPerson", _ContactPerson)
                .WriteElementString("ContactEmail", _ContactEmail)
                .WriteElementString("CompanyUrl", _CompanyUrl)
                .WriteElementString("CustomerId", _customerId.ToString)
                .WriteEndElement()

            End With

        End Sub
#End Region

    End Class

End Namespace
