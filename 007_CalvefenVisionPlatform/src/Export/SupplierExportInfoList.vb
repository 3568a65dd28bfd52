' Fills a read-only list of SupplierExportInfo from the supplier export table joined to supplier
' extended properties, adding one item per reader row. DataPortal_Fetch unlocks the list and mutes
' change notifications while adding, then restores both once the reader is done.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data

Namespace Export

	Public Class SupplierExportInfoList : Inherits CalvefenReadOnlyListBase(Of SupplierExportInfoList, SupplierExportInfo)

#Region " Factory Methods "

		Private Sub New()

		End Sub

#End Region

#Region " Data Access "

		''' <summary>
		''' Loads a <see cref="SupplierExportInfoList"></see> collection
		''' </summary>
		Private Sub DataPortal_Fetch()


			Me.IsReadOnly = False
			Me.RaiseListChangedEvents = False
			Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd = ctx.Connection.CreateCommand
					cmd.CommandType = CommandType.Text
					cmd.CommandTimeout = Database.DefaultReportCommandTimeOut

					' The left outer join keeps suppliers that have no extended property rows, and
					' a supplier with several matching rows yields several items.
					cmd.CommandText = String.Format("SELECT * from {0} left outer join {1} on {2} = {3} ", _
					"[cr].[SupplierExport]",
					"[cr].[SupplierExtendedProperty]",
					"SupplierId",
					"ObjectId")


					'Set the extended properties
					Common.Enquiry.CustomFields(Of Creditors.SupplierInfo).InitFields(GetType(Creditors.Supplier).Name)

					Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						While dr.Read
							Me.Add(SupplierExportInfo.GetObject(dr))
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
