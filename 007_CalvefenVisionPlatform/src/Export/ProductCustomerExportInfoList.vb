' Reads all rows of the product-customer export view into a read-only list of row objects, ordered
' by product code and then by customer code.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports ADL = Calvefen.Vision.Platform.Core.Data

Namespace Export
	Public Class ProductCustomerExportInfoList
		Inherits CalvefenReadOnlyListBase(Of ProductCustomerExportInfoList, ProductCustomerExportInfo)

		Private Sub New()
			' prevent direct creation

		End Sub

#Region " Data Access & Factory Methods "

		Private Sub DataPortal_Fetch()
			' While the list is filling, it is made writable and stops raising change events. Both
			' settings are restored after the reader and connection close.
			Me.IsReadOnly = False
			Me.RaiseListChangedEvents = False


			Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
				Using cmd = cn.Connection.CreateCommand

					cmd.CommandType = CommandType.Text

					' Uses the platform's report timeout instead of the command's default.
					cmd.CommandTimeout = Core.Data.Database.DefaultReportCommandTimeOut

					' ASC is written once, but SQL sorts both keys ascending by default. Rows
					' therefore run by product, then by customer within each product.
					cmd.CommandText = String.Format("SELECT * from {0} ORDER BY {1} , {2} ASC ", "[ic].[ProductCustomerExport]", "ProductCode", "CustomerCode")

					Using drTemp = New ADL.ExtendedSafeDataReader(cmd.ExecuteReader)
						While drTemp.Read
							Me.Add(ProductCustomerExportInfo.GetObject(drTemp))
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
