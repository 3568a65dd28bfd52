' Reads all rows of the product-barcode export view, sorted ascending by product code, and builds
' one row object per reader row in a read-only list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports ADL = Calvefen.Vision.Platform.Core.Data

Namespace Export
	Public Class ProductBarcodeExportInfoList
		Inherits CalvefenReadOnlyListBase(Of ProductBarcodeExportInfoList, ProductBarcodeExportInfo)

		Private Sub New()
			' prevent direct creation

		End Sub

#Region " Data Access & Factory Methods "

		Private Sub DataPortal_Fetch()
			' The list is made writable and its change events are silenced while rows are added.
			' Both settings are put back once the reader and connection are disposed.
			Me.IsReadOnly = False
			Me.RaiseListChangedEvents = False


			Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
				Using cmd = cn.Connection.CreateCommand

					' No command timeout is set here, so the command's default applies rather than
					' the report timeout that the other export lists use.
					cmd.CommandType = CommandType.Text

					cmd.CommandText = String.Format("SELECT * from {0} ORDER BY {1}  ASC", "[ic].[ProductBarcodeExport]", "ProductCode")

					Using drTemp = New ADL.ExtendedSafeDataReader(cmd.ExecuteReader)
						While drTemp.Read
							Me.Add(ProductBarcodeExportInfo.GetObject(drTemp))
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
