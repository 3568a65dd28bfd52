' Loads the jobs offered to the job mass update, one JobSourceDetail per row returned by the
' jc.JobMassUpdateWizard stored procedure. GetList hands its seven filter strings to the data
' portal, which runs Child_Fetch. Each string becomes a table parameter for one filter, and each
' row read is turned into a JobSourceDetail by GetObject and added to the list.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Extensions.SqlParameterExtensions

Namespace JobCosting.MassUpdate

    <Serializable()>
    Public Class JobSourceDetailList

        Inherits BusinessListBase(Of JobSourceDetailList, JobSourceDetail)

        Public Shared Function GetList(groups As String, sortCodes As String, priorities As String, statuses As String,
                                       taxCodes As String, projects As String, customers As String) As JobSourceDetailList
            Return DataPortal.FetchChild(Of JobSourceDetailList)(groups, sortCodes, priorities, statuses, taxCodes, projects, customers)
        End Function


#Region "    Data Access "


        Private Sub Child_Fetch(groups As String, sortCodes As String, priorities As String, statuses As String,
                                taxCodes As String, projects As String, customers As String)
            ' ListChanged events are suppressed while rows are added one by one, so listeners are
            ' not notified per row; they are switched back on after the connection is closed.
            Me.RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[JobMassUpdateWizard]"
                    ' Each filter string goes through the AddTableParameter extension under its
                    ' own parameter name, in the same order as the arguments of GetList.
                    cmd.Parameters.AddTableParameter("@JobGroupId", groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                    cmd.Parameters.AddTableParameter("@JobPriorityId", priorities)
                    cmd.Parameters.AddTableParameter("@JobStatusId", statuses)
                    cmd.Parameters.AddTableParameter("@TaxCodeId", taxCodes)
                    cmd.Parameters.AddTableParameter("@ProjectId", projects)
                    cmd.Parameters.AddTableParameter("@CustomerId", customers)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(JobSourceDetail.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
