' Reads every row of the job-contract export view and turns each reader row into a row object in a
' read-only list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports ADL = Calvefen.Vision.Platform.Core.Data

Namespace Export
	Public Class JobContractExportInfoList
		Inherits CalvefenReadOnlyListBase(Of JobContractExportInfoList, JobContractExportInfo)

		Private Sub New()
			' prevent direct creation

		End Sub

#Region " Data Access & Factory Methods "

		Private Sub DataPortal_Fetch()
			' Add works only while IsReadOnly is false. The list is unlocked and change events are
			' muted for the loop, then both are restored after the reader and connection are
			' disposed.
			Me.IsReadOnly = False
			Me.RaiseListChangedEvents = False


			Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
				Using cmd = cn.Connection.CreateCommand
					cmd.CommandType = CommandType.Text

					' Uses the platform's report timeout instead of the command's default.
					cmd.CommandTimeout = Core.Data.Database.DefaultReportCommandTimeOut

					' With no ORDER BY, rows arrive in whatever order the database returns them.
					cmd.CommandText = String.Format("SELECT * from {0}", "[jc].[JobContractExport]")

					Using drTemp = New ADL.ExtendedSafeDataReader(cmd.ExecuteReader)
						While drTemp.Read
							Me.Add(JobContractExportInfo.GetObject(drTemp))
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
