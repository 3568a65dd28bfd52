' Loads the read-only list of quote lines for one job id within an inclusive date window. GetList
' packs the job id and dates into a private criteria object and passes it to the data portal.
' DataPortal_Fetch then joins quote lines to their quote headers and keeps only posted headers
' dated inside the window. It adds one QuoteLineInfo per returned row, in reader order. The list
' is made writable and its change events are silenced only while it is being filled.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class QuoteLineInfoList
        Inherits CalvefenReadOnlyListBase(Of QuoteLineInfoList, QuoteLineInfo)


#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As QuoteLineInfoList

            Return DataPortal.Fetch(Of QuoteLineInfoList)(New JobTransactionViewCriteria(startDate, endDate, accountId))

        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)

            ' Add fails on a read-only list, so it is unlocked here. Turning events off prevents a
            ' ListChanged notification for every added row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' The nested Using blocks dispose the reader, the command and the connection manager
            ' in reverse order, including when an exception occurs.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandTimeout = Database.DefaultExtendedCommandTimeOut
                        ' Only fixed literals are placed into the text; the job id and dates
                        ' travel as parameters. Placeholder {5} is used for both bounds, so a
                        ' header dated exactly on StartDate or EndDate is included. Only rows with
                        ' IsPosted equal to 1 are returned.
                        .CommandText = String.Format( _
                            "SELECT L.*, H.*   " & _
                            "FROM {0} L  " & _
                            "INNER JOIN {1} H  " & _
                            "   ON L.{2} = H.{3}  " & _
                            "WHERE L.{4} = @JobId " & _
                            "   AND H.{5} >= @StartDate " & _
                            "   AND H.{5} <= @EndDate " & _
                            "   AND H.{6} = 1", _
                            "[dr].[SalesQuoteLineExpanded]", _
                            "[dr].[SalesQuoteExpanded]", _
                            "SalesQuoteId", _
                            "SalesQuoteId", _
                            "JobId", _
                            "TransactionDate", _
                            "IsPosted")
                        ' The criteria's AccountId supplies the JobId filter value.
                        .Parameters.AddWithValue("@JobId", criteria.AccountId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    End With
                    ' Each successful Read positions the reader on a row for GetObject to map. A
                    ' query with no rows leaves the list empty.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Add(QuoteLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            ' The list is locked again and events restored only after every row has been added.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Shared methods "

        ''' <summary>
        ''' Carries the job id and date window to DataPortal_Fetch. It is serializable so that it
        ''' can cross the data portal. Its values are set once in the constructor and exposed
        ''' read-only.
        ''' </summary>
        <Serializable()> _
        Private Class JobTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Private _endDate As DateTime
            Private _accountId As Integer

            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property

            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get
            End Property

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            ''' <summary>
            ''' The parameter order here, start, end, id, differs from GetList's order, id, start,
            ''' end.
            ''' </summary>
            Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub
        End Class

#End Region

    End Class

End Namespace
