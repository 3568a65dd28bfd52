Imports System.Xml

Namespace Licensing.ConstraintTypes

    ''' <summary>
    ''' Constrains a demonstration license to Duration days from the day it was issued.
    ''' </summary>
    <Serializable()> _
    Public Class DemoConstraint
        Inherits ConstraintBase

        Private _StartDate As DateTime = DateTime.Now.Date
        Private _Duration As Integer = 0

        Friend Sub New()
            _Name = "Demo Constraint"
            _Description = "The Demo Constraint constrains the user to a number of days from the issue of the license."
            _InValidMessage = "The Demo term of the license has expired."
        End Sub

        Public Property Duration() As Integer
            Get
                Return _Duration
            End Get
            Set(ByVal value As Integer)
                If _Duration <> value Then
                    _Duration = value
                    _IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Days left of the term; 0 or less once it has run out.
        ''' </summary>
        Friend Function DaysLeft() As Integer
            Return _Duration - (DateTime.Now.Date - _StartDate.Date).Days
        End Function

        Public Overrides ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint
            Get
                If Not Validate() Then
                    Return New InvalidSiteLicenseConstraint(_Name, _StartDate.AddDays(_Duration).ToString("dd/MM/yyyy"), InvalidSiteLicenseConstraintTypes.Expired)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend Overrides Sub FromXml(XmlData As String)
            Dim doc As New XmlDocument()
            doc.LoadXml(XmlData)
            FromXml(doc.SelectSingleNode("/Constraint"))
        End Sub

        Friend Overrides Sub FromXml(ItemNode As XmlNode)
            If ItemNode Is Nothing Then Throw New ArgumentNullException("The license data is null.")

            Dim dataNode As XmlNode = ItemNode.SelectSingleNode("StartDate/text()")
            If dataNode IsNot Nothing Then
                _StartDate = DateTime.Parse(dataNode.Value, New System.Globalization.CultureInfo("en-AU", True), System.Globalization.DateTimeStyles.NoCurrentDateDefault)
            End If

            dataNode = ItemNode.SelectSingleNode("Duration/text()")
            If dataNode IsNot Nothing Then
                _Duration = Convert.ToInt32(dataNode.Value)
            End If
        End Sub

        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)
            With xmlWriter
                .WriteStartElement("Constraint")
                .WriteElementString("Name", _Name)
                .WriteElementString("Type", Me.GetType.ToString)
                .WriteElementString("Description", _Description)
                .WriteElementString("StartDate", _StartDate.ToString("dd/MM/yyyy"))
                .WriteElementString("Duration", _Duration.ToString)
                .WriteEndElement()
            End With
        End Sub

        Friend Overrides Function Validate() As Boolean
            Return DaysLeft() > 0
        End Function

    End Class

End Namespace
