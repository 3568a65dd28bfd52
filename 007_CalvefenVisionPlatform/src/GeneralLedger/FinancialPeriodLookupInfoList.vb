' Holds the general ledger's financial periods, read once from the period table ordered by year
' and then period id, and answers period questions from that list in memory. Date lookups pick the
' first period whose start and end dates enclose the date; id lookups match on Id. The "current"
' variants pass the system date from the user default manager into the date-based methods. Year
' start and end ids are the smallest and largest period ids that share the matched period's
' YearId.
Imports System.Data.Sql
Imports Csla

Namespace GeneralLedger
<Serializable()>
Public Class FinancialPeriodLookupInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of FinancialPeriodLookupInfoList, FinancialPeriodLookupInfo)

    Public Function GetPeriod(ByVal FinancialDate As Date) As FinancialPeriodLookupInfo
        ' Both bounds are inclusive. If periods overlapped, the first one in load order (year,
        ' then period id) would be returned.
        Return Me.FirstOrDefault(Function(obj) obj.StartDate <= FinancialDate AndAlso obj.EndDate >= FinancialDate)
    End Function
    Public Function GetPeriod(ByVal FinancialPeriod As Integer) As FinancialPeriodLookupInfo
        Return Me.FirstOrDefault(Function(obj) obj.Id = FinancialPeriod)
    End Function
    Public Function GetCurrentPeriod() As FinancialPeriodLookupInfo
        Return GetPeriod(Common.UserDefaultManager.GetManager.CM.SystemDate)
    End Function
    Public Function GetPeriodStartDate(ByVal FinancialPeriod As Integer) As Date
        Dim ret = GetPeriod(FinancialPeriod)
        If ret Is Nothing Then
            ' An id that is not in the list yields Date.MaxValue here and also in
            ' GetPeriodEndDate.
            Return Date.MaxValue
        Else
            Return ret.StartDate
        End If
    End Function
    Public Function GetPeriodEndDate(ByVal FinancialPeriod As Integer) As Date
        Dim ret = GetPeriod(FinancialPeriod)
        If ret Is Nothing Then
            Return Date.MaxValue
        Else
            Return ret.EndDate
        End If
    End Function
    Public Function GetPeriodId(ByVal FinancialDate As Date) As Integer
        Dim ret = GetPeriod(FinancialDate)
        If ret Is Nothing Then
            ' Returning Nothing from an Integer function gives 0, so a date outside every period
            ' maps to id 0.
            Return Nothing
        Else
            Return ret.Id
        End If
    End Function

    Public Function GetCurrentPeriodId() As Integer
        Return GetPeriodId(Common.UserDefaultManager.GetManager.CM.SystemDate)
    End Function
    Public Function GetYearStartPeriodId(ByVal FinancialDate As Date) As Integer
        Dim period As FinancialPeriodLookupInfo = GetPeriod(FinancialDate)
        If period Is Nothing Then
            Return Nothing
        Else
            ' The filter always contains the matched period itself, so Min has at least one value.
            ' For example, if a year holds periods 13 to 24, any date in that year gives 13.
            Return (From r As FinancialPeriodLookupInfo In Me.Where(Function(p) p.YearId = period.YearId)
                    Select r.Id).Min
        End If

    End Function
    Public Function GetCurrentYearStartPeriodId() As Integer
        Return GetYearStartPeriodId(Common.UserDefaultManager.GetManager.CM.SystemDate)
    End Function
    Public Function GetYearEndPeriodId(ByVal FinancialDate As Date) As Integer
        Dim period As FinancialPeriodLookupInfo = GetPeriod(FinancialDate)
        If period Is Nothing Then
            Return Nothing
        Else
            ' This is the same year filter as above, but it takes the largest id. For periods 13
            ' to 24, the result is 24.
            Return (From r As FinancialPeriodLookupInfo In Me.Where(Function(p) p.YearId = period.YearId)
                    Select r.Id).Max
        End If
    End Function
    Public Function GetCurrentYearEndPeriodId() As Integer
        Return GetYearEndPeriodId(Common.UserDefaultManager.GetManager.CM.SystemDate)
    End Function

#Region "Synchronous Create/Update/Delete Methods"
    Private Sub New()
        '' Prevent direct creation
    End Sub
    Private Sub DataPortal_Fetch()
        ' Items can only be added while IsReadOnly is False. List change events stay off during
        ' the load, and both settings are restored once the reader is exhausted.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using db = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = db.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The ORDER BY sorts on YearId and then PeriodId. The date lookups above depend on
                ' this order when more than one period could match.
                cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4} FROM {5} ORDER BY {1},{0} ASC", "PeriodId", "YearId", "StartDate", "EndDate", "Description", "[gl].[Period]")
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        ' Each row is turned into a child item that reads its own columns from the
                        ' current reader position.
                        Me.Add(FinancialPeriodLookupInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
End Class
#End Region

End Namespace
