' Holds license usage counters and the machine details recorded with them, and converts them to
' and from XML. FromXml reads each element if present and passes the values to the private
' constructor. ToXmlString writes the same element names back, formatting dates in a fixed culture
' so they parse again on any machine. IncrementStatistics, ResetInfo and ResetStatistics change
' values in place. IncrementStatistics and ResetStatistics set the base class's _IsDirty so the
' owner knows a save is needed.
Imports System.Xml
Imports Calvefen.Vision.Platform.Licensing.ConstraintTypes

Namespace Licensing

    ''' <summary>
    ''' Keeps license use statistics.
    ''' Referrence is held on the site license.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    <Serializable()>
    Public Class Statistics
        Inherits SiteLicenseDataBase

        ''' <summary>
        ''' From GetNewStatistics the counters start at zero and the dates at DateTime.MinValue.
        ''' FromXml supplies the current time for missing dates instead.
        ''' </summary>
        Private _UsageCount As Long = 0
        Private _UsageDays As Integer = 0
        Private _LastAccessDate As DateTime
        Private _CreationDate As DateTime
        Private _FirstUseDate As DateTime
        Private _sqlServerName As String = ""
        Private _commonDatabaseName As String = ""
        Private _computerName As String = ""
        Private _domainName As String = ""

        ''' <summary>
        ''' Gets the Usage count.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property UsageCount() As Long
            Get
                Return _UsageCount
            End Get
        End Property

        ''' <summary>
        ''' Gets the Usage Days since system first used.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property UsageDays() As Integer
            Get
                Return _UsageDays
            End Get
        End Property

        ''' <summary>
        ''' Gets the Last Access Date.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property LastAccessDate() As DateTime
            Get
                Return _LastAccessDate
            End Get
        End Property

        ''' <summary>
        ''' Gets the Creation Date of this statistic entry
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property CreationDate() As DateTime
            Get
                Return _CreationDate
            End Get
        End Property

        ''' <summary>
        ''' Gets the FirstUseDate
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property FirstUseDate() As DateTime
            Get
                Return _FirstUseDate
            End Get
        End Property

        ''' <summary>
        ''' Gets the Sql Server Name
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property SqlServerName() As String
            Get
                Return _sqlServerName
            End Get
        End Property

        ''' <summary>
        ''' Gets the common database name
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property CommonDatabaseName() As String
            Get
                Return _commonDatabaseName
            End Get
        End Property

        ''' <summary>
        ''' Gets the computer name
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property ComputerName() As String
            Get
                Return _computerName
            End Get
        End Property


        ''' <summary>
        ''' Gets the Domain Name
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        ''' 
        Public ReadOnly Property DomainName() As String
            Get
                Return _domainName
            End Get
        End Property


        ''' <summary>
        ''' Load statistics from xml
        ''' </summary>
        ''' <param name="ItemNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Function FromXml(ByVal ItemNode As XmlNode) As Statistics

            ' Rejects a missing node up front. This is also the result when the string overload
            ' finds no /Statistics root.
            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            Dim _UsageCount As Long = 0
            Dim _UsageDays As Integer = 0
            ' Defaults for absent elements: zero counts, the current time for each date and empty
            ' strings for the names.
            Dim _LastAccessDate As DateTime = DateTime.Now
            Dim _CreationDate As DateTime = DateTime.Now
            Dim _FirstUseDate As DateTime = DateTime.Now
            Dim _ComonSqlServerName As String = ""
            Dim _xmlCommonDatabaseName As String = ""
            Dim _xmlComputerName As String = ""
            Dim _xmlDomainName As String = ""
            Dim _statisticsData As XmlNode

            'Declare Culture Info
            Dim fc As New System.Globalization.CultureInfo("en-AU", True)

            _statisticsData = ItemNode.SelectSingleNode("UsageCount/text()")
            ' Non-numeric text makes Convert throw FormatException instead of falling back to the
            ' default.
            If Not _statisticsData Is Nothing Then _UsageCount = Convert.ToInt64(_statisticsData.Value)

            _statisticsData = ItemNode.SelectSingleNode("UsageDays/text()")
            If Not _statisticsData Is Nothing Then _UsageDays = Convert.ToInt32(_statisticsData.Value)

            _statisticsData = ItemNode.SelectSingleNode("CreationDate/text()")
            ' Parsed with the en-AU culture that ToXmlString writes with, so day and month keep
            ' their order on any machine. NoCurrentDateDefault makes a time-only value fall on 1
            ' January of year 1 instead of today.
            If Not _statisticsData Is Nothing Then _CreationDate = DateTime.Parse(_statisticsData.Value, fc, Globalization.DateTimeStyles.NoCurrentDateDefault)

            _statisticsData = ItemNode.SelectSingleNode("FirstUseDate/text()")
            If Not _statisticsData Is Nothing Then _FirstUseDate = DateTime.Parse(_statisticsData.Value, fc, Globalization.DateTimeStyles.NoCurrentDateDefault)

            _statisticsData = ItemNode.SelectSingleNode("LastAccessDate/text()")
            If Not _statisticsData Is Nothing Then _LastAccessDate = DateTime.Parse(_statisticsData.Value, fc, Globalization.DateTimeStyles.NoCurrentDateDefault)

            _statisticsData = ItemNode.SelectSingleNode("SqlServerName/text()")
            If Not _statisticsData Is Nothing Then _ComonSqlServerName = _statisticsData.Value

            _statisticsData = ItemNode.SelectSingleNode("CommonDatabaseName/text()")
            If Not _statisticsData Is Nothing Then _xmlCommonDatabaseName = _statisticsData.Value

            _statisticsData = ItemNode.SelectSingleNode("ComputerName/text()")
            If Not _statisticsData Is Nothing Then _xmlComputerName = _statisticsData.Value

            _statisticsData = ItemNode.SelectSingleNode("DomainName/text()")
            If Not _statisticsData Is Nothing Then _xmlDomainName = _statisticsData.Value


            Return New Statistics(_UsageCount, _UsageDays, _CreationDate, _FirstUseDate, _LastAccessDate, _ComonSqlServerName, _xmlCommonDatabaseName, _xmlComputerName, _xmlDomainName)

        End Function

        ''' <summary>
        ''' Load the statistics from xml contained in a string
        ''' </summary>
        ''' <param name="XmlData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Function FromXml(ByVal XmlData As String) As Statistics

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(XmlData)

            ' Only a root element named Statistics is found; any other root yields Nothing, and
            ' the node overload throws.
            Return FromXml(xmlDoc.SelectSingleNode("/Statistics"))

        End Function

        ''' <summary>
        ''' Gets a new statistics object.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Friend Shared Function GetNewStatistics() As Statistics
            ' Uses the empty constructor, so the object is not dirty until IncrementStatistics or
            ' ResetStatistics changes it.
            Return New Statistics
        End Function

        ''' <summary>
        ''' Default Constructor.
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new Statistic Record
        ''' </summary>
        ''' <param name="UsageCount"></param>
        ''' <param name="UsageDays"></param>
        ''' <param name="CreationDate"></param>
        ''' <param name="FirstUseDate"></param>
        ''' <param name="LastAccessDate"></param>
        ''' <remarks></remarks>
        ''' 
        Private Sub New(ByVal UsageCount As Long, ByVal UsageDays As Integer, ByVal CreationDate As DateTime, ByVal FirstUseDate As DateTime, ByVal LastAccessDate As DateTime, ByVal SqlServerName As String, ByVal CommonDatabaseName As String, _
        ByVal ComputerName As String, ByVal DomainName As String)

            ' Stores the parsed values without setting _IsDirty, so a freshly loaded record counts
            ' as unchanged.
            _UsageCount = UsageCount
            _UsageDays = UsageDays
            _CreationDate = CreationDate
            _FirstUseDate = FirstUseDate
            _LastAccessDate = LastAccessDate
            _sqlServerName = SqlServerName
            _commonDatabaseName = CommonDatabaseName
            _computerName = ComputerName
            _domainName = DomainName

        End Sub

        ''' <summary>
        ''' Serializes the statistics object to XML
        ''' </summary>
        ''' <param name="xmlWriter"></param>
        ''' <remarks></remarks>
        ''' 
        Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter
                .WriteStartElement("Statistics")

                .WriteElementString("UsageCount", _UsageCount.ToString)
                .WriteElementString("UsageDays", _UsageDays.ToString)
                ' Each date is formatted with a new en-AU culture. FromXml must keep parsing with
                ' that same culture, or stored dates may be misread.
                .WriteElementString("CreationDate", _CreationDate.ToString(New System.Globalization.CultureInfo("en-AU", True)))
                .WriteElementString("FirstUseDate", _FirstUseDate.ToString(New System.Globalization.CultureInfo("en-AU", True)))
                .WriteElementString("LastAccessDate", _LastAccessDate.ToString(New System.Globalization.CultureInfo("en-AU", True)))
                .WriteElementString("SqlServerName", _sqlServerName)
                .WriteElementString("CommonDatabaseName", _commonDatabaseName)
                .WriteElementString("ComputerName", _computerName)
                .WriteElementString("DomainName", _domainName)
                .WriteEndElement()
            End With

        End Sub

        ''' <summary>
        ''' IncrementStatistics to the Accurate usage level
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Friend Sub IncrementStatistics()

            ' Every call counts as one use and flags the record for saving, even when the day has
            ' not changed.
            _IsDirty = True
            _UsageCount += 1

            ' DateDiff with DateInterval.Day counts calendar-day boundaries, not 24-hour spans. A
            ' last access at 23:50 and a call at 00:10 the next day adds a usage day; 00:10 to
            ' 23:50 on the same day does not. A gap of several days still adds only one.
            ' LastAccessDate keeps the first access of the current day, because later calls that
            ' day leave it alone.
            If DateDiff(DateInterval.Day, _LastAccessDate, DateTime.Now) <> 0 Then
                _UsageDays += 1
                _LastAccessDate = DateTime.Now
            End If

        End Sub

        ''' <summary>
        ''' Resets the Computer name and domain name for Multi-Client Gui
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Public Sub ResetInfo()
            ' Replaces whatever was loaded from XML with the current SQL Server, database,
            ' computer and domain names from the constraint types. Unlike IncrementStatistics and
            ' ResetStatistics, this leaves _IsDirty as it is.
            _sqlServerName = SqlServerConstraint.GetCommonSqlServerName
            _commonDatabaseName = SqlServerConstraint.GetCommonDatabaseName
            _computerName = ComputerConstraint.GetComputerName
            _domainName = DomainConstraint.GetDomainName()
        End Sub

        ''' <summary>
        ''' Resets the statistics
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Friend Sub ResetStatistics()
            ' Clears both counters, restarts all three dates at the current time and flags the
            ' record for saving.
            _UsageDays = 0
            _UsageCount = 0
            _CreationDate = DateTime.Now
            _FirstUseDate = DateTime.Now
            _LastAccessDate = DateTime.Now
            _IsDirty = True
        End Sub

    End Class

End Namespace
