' Limits a licence to a term by holding an end date and a cached count of days remaining, and
' fails once that count drops below one. RentalDaysLeft recomputes whole days from today to the
' end date and keeps the smaller of that figure and the cached count, so the count can only fall.
' Validate, and through it InvalidConstraintInfo, both go through RentalDaysLeft. FromXml restores
' both values from day-first date text and an integer, and ToXmlString writes them back in the
' same forms.
Imports System.Xml

Namespace Licensing.ConstraintTypes

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing.ConstraintTypes
    ''' Class	 : RentalConstraint
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    ''' Represents a licensing constraint that derives from the ConstraintBase class. 
    ''' It is used to constrain the license to a pre assigned term.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class RentalConstraint
        Inherits ConstraintBase
        Implements IRental


#Region " RentalConstraint - Member Variables "

        ''' <summary>
        ''' Starts at 10000 so the first RentalDaysLeft call adopts the date difference for any end
        ''' date closer than that. RentalDaysLeft only ever lowers this value, while FromXml may
        ''' load any value.
        ''' </summary>
        Private _daysLeft As Integer = 10000
        ''' <summary>
        ''' A new constraint ends today, which RentalDaysLeft turns into zero days and Validate
        ''' treats as expired.
        ''' </summary>
        Private _EndDate As DateTime = DateTime.Now

#End Region

#Region " RentalConstraint - Constructor "

        ''' <exclude /> 
        Friend Sub New()
            _Name = "Rental Constraint"
            _Description = "The Rental Constraint constrains the user to a specified end date."
            _InValidMessage = "The Rental term of the license has expired."
        End Sub

#End Region

#Region "  ConstraintBase - Method Overrides  "

        ''' <exclude /> 
        Friend Overrides Sub FromXml( _
                ByVal XmlData As String)

            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)
            Me.FromXml(doc.SelectSingleNode("/Constraint"))

        End Sub

        ''' <exclude /> 
        Friend Overrides Sub FromXml( _
                ByVal ItemNode As XmlNode)

            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' Get the End Date.
            Dim dateNode As XmlNode = ItemNode.SelectSingleNode("EndDate/text()")

            If dateNode IsNot Nothing Then
                ' The en-AU culture reads the day before the month, matching the dd/MM/yyyy text
                ' that ToXmlString writes. NoCurrentDateDefault gives a time-only string the first
                ' day of year 1 instead of today's date. Text that cannot be parsed throws
                ' FormatException.
                _EndDate = DateTime.Parse(dateNode.Value, New System.Globalization.CultureInfo("en-AU", True), System.Globalization.DateTimeStyles.NoCurrentDateDefault)
            End If

            dateNode = ItemNode.SelectSingleNode("DaysLeft/text()")

            If dateNode IsNot Nothing Then
                ' Convert.ToInt32 throws on text that is not a number. A stored count lower than
                ' the date difference survives, because RentalDaysLeft only lowers the cache.
                _daysLeft = Convert.ToInt32(dateNode.Value)
            End If

        End Sub

        ''' <exclude /> 
        Friend Overrides Sub ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                .WriteStartElement("Constraint")
                .WriteElementString("Name", _Name)
                .WriteElementString("Type", Me.GetType().ToString())
                .WriteElementString("Description", _Description)
                ' Only the date part is written, so any time of day on the end date is lost at the
                ' next load.
                .WriteElementString("EndDate", _EndDate.ToString("dd/MM/yyyy"))
                .WriteElementString("DaysLeft", _daysLeft.ToString())
                .WriteEndElement()

            End With

        End Sub

#End Region

#Region " ConstraintBase - Validation and Constraint Checking Logic "

        ''' <exclude /> 
        Friend Overrides Function Validate() As Boolean

            ' Fewer than one day left fails. An end date of today gives 0 and fails, tomorrow
            ' gives 1 and passes, and a past date gives a negative count.
            If Me.RentalDaysLeft < 1 Then
                Return False
            Else
                Return True
            End If

        End Function

#End Region

#Region "  RentalConstraint - Retrieval Commands  "

        ''' <exclude /> 
        Public Overrides ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint
            Get

                If Me.Validate() = False Then
                    ' The reported value is the end date in the same day-first text used in the
                    ' XML.
                    Return New InvalidSiteLicenseConstraint(Me._Name, Me._EndDate.ToString("dd/MM/yyyy"), InvalidSiteLicenseConstraintTypes.Expired)
                Else
                    Return Nothing
                End If

            End Get
        End Property


        ''' <summary>
        ''' Returns the number of days left until the rental of the license expires.
        ''' </summary>
        ''' 
        ''' <returns>
        ''' An integer representing the days left until the rental of the license expires.
        ''' </returns>
        ''' 
        ''' <remarks>Will automatically update the cached value.</remarks>
        ''' 
        ''' 
        Public Function RentalDaysLeft() As Integer Implements IRental.RentalDaysLeft


            ' Example: with the end date ten days ahead and 10000 cached, the difference is 10,
            ' which replaces the cache. If the XML had loaded 3, the 10 is ignored and 3 is
            ' returned. Comparing the .Date values counts calendar days whatever the time of day.
            If (_EndDate.Date - DateTime.Now.Date).Days < Me._daysLeft Then
                Me._daysLeft = (_EndDate.Date - DateTime.Now.Date).Days
            End If

            Return Me._daysLeft

        End Function

#End Region

#Region "  IRental - Interface Implementation  "

        ''' <summary>
        ''' Gets or sets the licence start date.
        ''' </summary>
        ''' 
        Private Property _StartDate() As DateTime Implements IRental.StartDate

            Get
                Return DateTime.MinValue
            End Get

            Set(ByVal Value As DateTime)
            End Set

        End Property

        ''' <summary>
        ''' Gets or sets the licence expiry date.
        ''' </summary>
        ''' 
        Public Property ExpiryDate() As DateTime Implements Licensing.IRental.ExpiryDate

            Get
                Return _EndDate
            End Get

            Set(ByVal Value As DateTime)

                ' Changing the date leaves _daysLeft as it is. Because RentalDaysLeft only lowers
                ' the cache, an earlier date shortens the count at the next call, while a later
                ' date does not lengthen it.
                If (_EndDate.Equals(Value) = False) Then
                    _EndDate = Value
                    _IsDirty = True
                End If

            End Set

        End Property

#End Region


    End Class

End Namespace
