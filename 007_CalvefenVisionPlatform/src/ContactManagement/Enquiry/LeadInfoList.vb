' Loads a read-only list of lead entries by running a stored procedure through the CSLA data
' portal. GetList wraps the integer in a single-value criteria, and DataPortal.Fetch routes it to
' DataPortal_Fetch, which reads each result row into a LeadInfo and appends it.
Imports Calvefen.Vision.Platform.Core.SecurityManagement
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data

Namespace ContactManagement.Enquiry
    <Serializable()> _
    Public NotInheritable Class LeadInfoList
        Inherits CalvefenReadOnlyListBase(Of LeadInfoList, LeadInfo)

#Region "Methods"

        ''' <summary>
        ''' Private, so callers must go through GetList while the data portal still creates the
        ''' instance.
        ''' </summary>
        Private Sub New()

        End Sub
        Friend Shared Function GetList(ByVal CustomerId As Integer) As LeadInfoList

            Return DataPortal.Fetch(Of LeadInfoList)(New SingleCriteria(Of LeadInfoList, Integer)(CustomerId))

        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of LeadInfoList, Integer))
            ' A read-only list rejects Add, so the lock is lifted only while rows load and is
            ' restored afterwards.
            Me.IsReadOnly = False
            ' Mutes per-item ListChanged notifications during the bulk load.
            Me.RaiseListChangedEvents = False
            Using ctx As ConnectionManager(Of SqlConnection) = Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getLeadHistory]"
                    cmd.Parameters.AddWithValue("@CampaignId", criteria.Value)
                    ' Each row becomes one LeadInfo; an empty result leaves the list empty.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(LeadInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
