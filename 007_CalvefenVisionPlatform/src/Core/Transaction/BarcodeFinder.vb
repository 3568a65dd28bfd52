' Looks up a barcode in the product barcode table and returns the product, location and unit of
' measure it maps to. The shared FindProduct stores the barcode on a new command, sends it through
' the CSLA data portal, and reads Result back from the instance the portal returns.
' DataPortal_Execute runs a parameterised query on the platform company connection and keeps only
' the first row read. When nothing matches, the result is all zeros rather than Nothing.
Imports Csla
Imports System.Data.SqlClient

Namespace Core.Transaction

   Public Class BarcodeFinder
      Inherits CommandBase

      Public Class ProductBarcodeInfo

         Public ReadOnly Product As Integer
         Public ReadOnly Location As Integer
         Public ReadOnly UnitOfMeasure As Integer

         Public Sub New(productId As Integer, locationId As Integer, unitOfMeasureId As Integer)
            Me.Product = productId
            Me.Location = locationId
            Me.UnitOfMeasure = unitOfMeasureId
         End Sub

      End Class

      Private Barcode As String
      Private Result As ProductBarcodeInfo

      Private Sub New()
         ' require use of factory method
      End Sub

      Public Shared Function FindProduct(barcode As String) As ProductBarcodeInfo
         Dim cmd As New BarcodeFinder
         cmd.Barcode = barcode
         ' The portal may hand back a different instance from the one sent, so Result must be read
         ' from the returned object.
         cmd = DirectCast(DataPortal.Execute(cmd), BarcodeFinder)

         Return cmd.Result
      End Function

      Protected Overrides Sub DataPortal_Execute()

         Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

            Using cmd = mgr.Connection.CreateCommand
               cmd.CommandType = CommandType.Text
               cmd.CommandText = String.Format("SELECT {0},{1},{2} FROM {3} WHERE {4} = @Value", _
                                               "ProductId", _
                                               "LocationId", _
                                               "UnitOfMeasureId", _
                                               "[ic].[ProductBarcode]", _
                                               "Barcode")
               cmd.Parameters.AddWithValue("@Value", Barcode)

               Using drList As New Platform.Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                  If drList.Read() Then
                     Result = New ProductBarcodeInfo( _
                        drList.GetInteger("ProductId"), _
                        drList.GetInteger("LocationId"), _
                        drList.GetInteger("UnitOfMeasureId"))
                     Exit Sub
                  End If
               End Using

            End Using
         End Using

         ' Reached only when no row was read, so callers can test for a Product of 0 to detect an
         ' unknown barcode.
         Result = New ProductBarcodeInfo(0, 0, 0)

      End Sub

   End Class

End Namespace
