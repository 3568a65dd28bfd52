' Loads every row of jc.JobExport into a read-only list of JobExportInfo, together with any
' matching jc.JobExtendedProperty columns. The left join keeps jobs that have no extended
' properties. Custom fields for the Job type are initialised before the reader opens. Each row is
' handed to JobExportInfo.GetObject.
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.JobCosting
Imports System.Data

Namespace Export
Public Class JobExportInfoList : Inherits CalvefenReadOnlyListBase(Of JobExportInfoList, JobExportInfo)

#Region " Factory Methods "

    Private Sub New()
    End Sub

#End Region

#Region " Data Access "
    Private Sub DataPortal_Fetch()
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Uses the longer report timeout, since this query reads the whole export table
                ' with no filter.
                cmd.CommandTimeout = Database.DefaultReportCommandTimeOut              ' use this on reports to avoid timeout exceptions

                cmd.CommandText = String.Format("SELECT * " + _
                                                "from {0} " + _
                                                "left outer join {1} on {2} = {3} ", "[jc].[JobExport]", _
                                                                                     "[jc].[JobExtendedProperty]", _
                                                                                     "JobId", _
                                                                                     "ObjectId")


                ' This runs before the reader opens, so custom field setup for Job is complete
                ' before any row reaches JobExportInfo.GetObject.
                Common.Enquiry.CustomFields(Of JobInfo).InitFields(GetType(Job).Name)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(JobExportInfo.GetObject(edr))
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
