' Loads every financial year from the year table into a read-only list, highest YearId first, and
' lets callers find one year by its id.
Imports Csla

Namespace GeneralLedger
<Serializable>
Public Class FinancialYearLookupInfoList
    Inherits Core.CalvefenReadOnlyListBase(Of FinancialYearLookupInfoList, FinancialYearLookupInfo)

    Public Function GetYear(ByVal YearId As Integer) As FinancialYearLookupInfo

        ' Returns Nothing when no loaded year has the given id.
        Return Me.FirstOrDefault(Function(obj) obj.Id = YearId)

    End Function

#Region "Synchronous Create/Update/Delete Methods"
    Private Sub New()
        '' Prevent direct creation
    End Sub
    Private Sub DataPortal_Fetch()
        ' Adding is only possible while the list is not read-only. Change notifications are
        ' suppressed during the fill and switched back on afterwards.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using db = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = db.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' DESC puts the highest YearId first, so the list is ordered newest id first.
                cmd.CommandText = String.Format("SELECT {0}, {1} FROM {2} ORDER BY {0} DESC", "YearId", "Description", "[gl].[Year]")
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        ' Each row becomes a FinancialYearLookupInfo that reads YearId and
                        ' Description itself.
                        Me.Add(FinancialYearLookupInfo.GetObject(dr))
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
