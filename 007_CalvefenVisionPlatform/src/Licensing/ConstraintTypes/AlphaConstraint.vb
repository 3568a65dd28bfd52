' Limits a license to an end date. The constraint reads EndDate and DaysLeft from a Constraint XML
' element, writes the same shape back, and passes Validate while at least one day remains.
' RentalDaysLeft does the work, and Validate and InvalidConstraintInfo both reach it. Each call
' may lower the stored day count, so checking validity also changes what ToXmlString later writes.
Imports System.Xml
Imports Calvefen.Vision.Platform.Licensing

Namespace Licensing.ConstraintTypes
<Serializable()> _
Public Class AlphaConstraint
    Inherits ConstraintBase
    Implements IRental

#Region " Bussiness Properties "

    ''' <summary>
    ''' Starts high so the first RentalDaysLeft call replaces it with the days until the end date,
    ''' unless the XML supplied a smaller DaysLeft.
    ''' </summary>
    Private _daysLeft As Integer = 10000
    ''' <summary>
    ''' Defaults to construction time, so a constraint with no loaded end date has 0 days left and
    ''' fails Validate.
    ''' </summary>
    Private _EndDate As DateTime = DateTime.Now

#End Region

    Public Overrides ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint
        Get
            If Not Validate() Then
                Return New InvalidSiteLicenseConstraint(_Name, _EndDate.ToString("dd/MM/yyyy"), InvalidSiteLicenseConstraintTypes.Expired)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend Function RentalDaysLeft() As Integer Implements IRental.RentalDaysLeft

        ' Keeps the smaller of the stored count and the whole days from today to the end date, so
        ' the count never rises. Example: stored 10000 with the end date 10 days ahead gives 10;
        ' stored 3 with the same date stays 3; an end date of yesterday gives -1.
        If (_EndDate.Date - DateTime.Now.Date).Days < _daysLeft Then
            _daysLeft = (_EndDate.Date - DateTime.Now.Date).Days
        End If

        Return _daysLeft

    End Function

    Private Property StartDate As DateTime Implements IRental.StartDate
        Get
            Return Nothing
        End Get
        Set(value As DateTime)

        End Set
    End Property

    Public Property ExpiryDate() As DateTime Implements IRental.ExpiryDate
        Get
            Return _EndDate
        End Get
        Set(value As DateTime)
            ' Only a real change marks the constraint dirty.
            If _EndDate.Equals(value) = False Then
                _EndDate = value
                _IsDirty = True
            End If
        End Set
    End Property
    Friend Sub New()
        _Name = "Alpha Constraint"
        _Description = "The Alpha Constraint constrains the user to a specified end date for a Alpha version only."
        _InValidMessage = "The Alpha term of the license has expired."
    End Sub

    Friend Overrides Sub FromXml(XmlData As String)
        Dim xmlTempReader As New XmlDocument()
        xmlTempReader.LoadXml(XmlData)
        FromXml(xmlTempReader.SelectSingleNode("/Constraint"))
    End Sub

    Friend Overrides Sub FromXml(ItemNode As XmlNode)
        If ItemNode Is Nothing Then Throw New ArgumentNullException("The license data is null.")

        Dim dataNode As XmlNode = ItemNode.SelectSingleNode("EndDate/text()")
        If dataNode IsNot Nothing Then
            ' The en-AU culture reads day first, matching the dd/MM/yyyy text ToXmlString writes;
            ' an absent element keeps the current value.
            _EndDate = DateTime.Parse(dataNode.Value, New System.Globalization.CultureInfo("en-AU", True), System.Globalization.DateTimeStyles.NoCurrentDateDefault)
        End If

        dataNode = ItemNode.SelectSingleNode("DaysLeft/text()")
        If dataNode IsNot Nothing Then
            _daysLeft = Convert.ToInt32(dataNode.Value)
        End If

    End Sub

    Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)
        With xmlWriter
            .WriteStartElement("Constraint")
            .WriteElementString("Name", _Name)
            .WriteElementString("Type", Me.GetType.ToString)
            .WriteElementString("Description", _Description)
            .WriteElementString("EndDate", _EndDate.ToString("dd/MM/yyyy"))
            .WriteElementString("DaysLeft", _daysLeft.ToString)
            .WriteEndElement()
        End With
    End Sub

    Friend Overrides Function Validate() As Boolean
        ' Fails once the end date is today or earlier, or when the stored DaysLeft is below 1.
        If (RentalDaysLeft() < 1) Then
            Return False
        End If
        Return True
    End Function

End Class
End Namespace
