' Fetches activity categories into a read-only list of lookup entries. It runs the same select on
' the ActivityCategory table as ActivityCategoryInfoList, but builds ActivityCategoryLookupInfo
' items. A date criterion limits the rows to those modified on or after that date; without one,
' every row is read.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core

Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement
<Serializable()> _
Public NotInheritable Class ActivityCategoryLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of ActivityCategoryLookupInfoList, ActivityCategoryLookupInfo)


#Region " Factory Methods "

    Private Sub New()
        ' prevent direct creation
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of ActivityCategoryLookupInfoList, Date?)(Nothing))
    End Sub


    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ActivityCategoryLookupInfoList, Date?))
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0}", "[crm].[ActivityCategory]")
                ' The date goes in as a parameter rather than into the query text. The comparison
                ' is inclusive, so a row stamped exactly at the date is read again.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If
                Using edr As New Core.Data.ExtendedSafeDataReader( _
                    cmd.ExecuteReader)
                    ' One item is added per row, in the order the reader returns the rows; the
                    ' query has no order by.
                    Do While edr.Read
                        Me.Add(ActivityCategoryLookupInfo.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class
End Namespace
