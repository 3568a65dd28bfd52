' Describes the licensed product, with short and long names, assembly name, version, developer,
' description and serial number, all strings, and converts it to and from a Product XML element.
' FromXml(String) loads a document and hands its /Product root to FromXml(XmlNode), which reads
' each field from the text of the matching child element. A field is left empty when its child is
' missing or has no text. The values then go through the public constructor in a fixed order, and
' ToXmlString writes them back under the same element names. The setters compare with
' String.Equals, so reassigning an equal value changes nothing.
Namespace Licensing
    <Serializable()> _
    Public Class Product
        Inherits SiteLicenseDataBase

        ''' <summary>
        ''' Every field starts as String.Empty rather than Nothing, which the setters' field.Equals
        ''' calls need in order not to throw on a blank product.
        ''' </summary>
        Private _ShortName As String = String.Empty
        Private _LongName As String = String.Empty
        Private _AssemblyName As String = String.Empty
        Private _Version As String = String.Empty
        Private _Developer As String = String.Empty
        Private _Description As String = String.Empty
        Private _SerialNumber As String = String.Empty

        Public Property ShortName() As String
            Get
                Return _ShortName
            End Get
            Set(ByVal value As String)
                ' String.Equals is ordinal and case-sensitive, so changing 'abc' to 'ABC' counts
                ' as a change and sets _IsDirty.
                If Not _ShortName.Equals(value) Then
                    _ShortName = value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property LongName() As String
            Get
                Return _LongName
            End Get
            Set(ByVal value As String)
                If Not _LongName.Equals(value) Then
                    _LongName = value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property AssemblyName() As String
            Get
                Return _AssemblyName
            End Get
            Set(ByVal value As String)
                If Not _AssemblyName.Equals(value) Then
                    _AssemblyName = value
                End If
            End Set
        End Property

        Public Property Version() As String
            Get
                Return _Version
            End Get
            Set(ByVal Value As String)
                If Not _Version.Equals(value) Then
                    _Version = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        Public Property Developer() As String
            Get
                Return _Developer
            End Get
            Set(ByVal value As String)
                If Not _Developer.Equals(Value) Then
                    _Developer = Value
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

        Public Property SerialNumber() As String
            Get
                Return _SerialNumber
            End Get
            Set(ByVal value As String)
                If Not _SerialNumber.Equals(Value) Then
                    _SerialNumber = Value
                    _IsDirty = True
                End If
            End Set
        End Property

        Friend Shared Function FromXml(ByVal ItemNode As System.Xml.XmlNode) As Product
            ' A Nothing node throws ArgumentNullException, which is also where FromXml(String)
            ' ends up when the root element is not named Product.
            If ItemNode Is Nothing Then Throw New ArgumentNullException("The license data is empty.")
            Dim _ShortName As String = String.Empty
            Dim _LongName As String = String.Empty
            Dim _AssemblyName As String = String.Empty
            Dim _Version As String = String.Empty
            Dim _Developer As String = String.Empty
            Dim _Description As String = String.Empty
            Dim _SerialNumber As String = String.Empty

            ' text() selects the element's first text child, so an empty element such as
            ' <ShortName/> leaves the value empty, the same as a missing element.
            Dim xmlChild As Xml.XmlNode = ItemNode.SelectSingleNode("ShortName/text()")
            If Not (xmlChild Is Nothing) Then _ShortName = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("LongName/text()")
            If Not xmlChild Is Nothing Then _LongName = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("AssemblyName/text()")
            ' Any exception while reading the assembly name text is caught, and the value stays
            ' String.Empty.
            If Not xmlChild Is Nothing Then
                Try
                    _AssemblyName = xmlChild.Value
                Catch
                End Try
            End If

            xmlChild = ItemNode.SelectSingleNode("Version/text()")
            If Not xmlChild Is Nothing Then _Version = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("Developer/text()")
            If Not xmlChild Is Nothing Then _Developer = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("Description/text()")
            If Not xmlChild Is Nothing Then _Description = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("SerialNumber/text()")
            If Not xmlChild Is Nothing Then _SerialNumber = xmlChild.Value

            xmlChild = ItemNode.SelectSingleNode("NumberOfUsers/text()")
            If Not xmlChild Is Nothing Then Convert.ToInt32(xmlChild.Value)

            ' Argument order must match the constructor (short name, long name, assembly name,
            ' version, developer, description, serial number); all are strings, so a swapped pair
            ' would still compile.
            Return New Product(_ShortName, _LongName, _AssemblyName, _Version, _Developer, _Description, _SerialNumber)
        End Function

        Friend Shared Function FromXml(ByVal XmlData As String) As Product
            Dim xmlDoc As New Xml.XmlDocument()
            xmlDoc.LoadXml(XmlData)
            Return FromXml(xmlDoc.SelectSingleNode("/Product"))
        End Function

        ''' <summary>
        ''' Returns a blank product for callers that fill it through the setters.
        ''' </summary>
        Friend Shared Function GetNewProduct() As Product
            Return New Product()
        End Function

        ''' <summary>
        ''' Private, so outside this class a blank product comes only from GetNewProduct.
        ''' </summary>
        Private Sub New()
            'own class only
        End Sub

        ''' <summary>
        ''' Copies the values straight into the fields without the setters, so construction does not
        ''' touch _IsDirty.
        ''' </summary>
        Public Sub New(ByVal ShortName As String, _
                        ByVal LongName As String, _
                        ByVal AssemblyName As String, _
                        ByVal Version As String, _
                        ByVal Developer As String, _
                        ByVal Description As String, _
                        ByVal SerialNumber As String)
            _ShortName = ShortName
            _LongName = LongName
            _AssemblyName = AssemblyName
            _Version = Version
            _Developer = Developer
            _Description = Description
            _SerialNumber = SerialNumber
        End Sub

        ''' <summary>
        ''' Writes one Product element with the seven children in constructor order; FromXml finds
        ''' children by name, so reading it back does not depend on that order.
        ''' </summary>
        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)
            With xmlWriter
                .WriteStartElement("Product")
                .WriteElementString("ShortName", _ShortName)
                .WriteElementString("LongName", _LongName)
                .WriteElementString("AssemblyName", _AssemblyName)
                .WriteElementString("Version", _Version)
                .WriteElementString("Developer", _Developer)
                .WriteElementString("Description", _Description)
                .WriteElementString("SerialNumber", _SerialNumber)
                .WriteEndElement()
            End With
        End Sub

    End Class

End Namespace
