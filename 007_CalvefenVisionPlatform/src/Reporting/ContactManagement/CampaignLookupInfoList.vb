' Loads the campaign lookup list from [crm].[Campaign] through the data portal and puts a
' placeholder item in front of the rows. The parameterless fetch forwards to the date-criteria
' fetch with no date, which reads every row. When a date is given, only rows changed since that
' date are read. Each reader row becomes a child item through CampaignLookupInfo.GetObject. The
' list is open for adding only while it loads.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.ContactManagement


<Serializable()> _
Public NotInheritable Class CampaignLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of CampaignLookupInfoList, CampaignLookupInfo)


#Region " Constructor "

    Private Sub New()
    End Sub

#End Region


#Region " Data Access "


    Private Sub DataPortal_Fetch()

        ' An empty Date? makes HasValue false below, so no WHERE clause is added and the whole
        ' table is read.
        DataPortal_Fetch(New SingleCriteria(Of CampaignLookupInfoList, Date?)(Nothing))

    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CampaignLookupInfoList, Date?))

        ' The read-only list refuses Add while it is locked, so the flag is lowered for loading
        ' and raised again once the rows are in.
        Me.Isreadonly = False
        ' The "(None)" placeholder is added before the query runs, so it comes first even when the
        ' query returns no rows, and also on a date-filtered read.
        Add(CampaignLookupInfo.NewObject)
        Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT {0}," & vbCrLf & _
                                             "											               {1}, " & vbCrLf & _
                                             "											               {2}, " & vbCrLf & _
                                             "											               {3} " & vbCrLf & _
                                             "										            FROM {4}", _
                                              "CampaignId", _
                                              "Code", _
                                              "Description", _
                                              "IsActive", _
                                              "[crm].[Campaign]")

                ' For example, given a date, only rows whose LastModifiedOn is on or after it are
                ' returned. The date travels as a command parameter, not as text inside the SQL.
                If criteria.Value.HasValue Then
                    'A date was passed indicating this was not the first attempt at retrieving 
                    'objects. SO we should only retrieve objects since the date passed
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                ' Every returned row is turned into an item in reader order, after the
                ' placeholder.
                Using result As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While result.Read
                        Add(CampaignLookupInfo.GetObject(result))
                    End While
                End Using
            End Using
        End Using
        Me.Isreadonly = True

    End Sub

#End Region


End Class


End Namespace
