' Loads all rows of [ic].[ProductUnitOfMeasureExport] on the platform connection into a read-only
' list, ordered by product code and then unit-of-measure code. DataPortal_Fetch runs the query and
' builds one child item per row through ProductUnitOfMeasureExportInfo.GetObject.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
  Public Class ProductUnitOfMeasureExportInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductUnitOfMeasureExportInfoList, ProductUnitOfMeasureExportInfo)

#Region " Factory Methods "

    Private Sub New()

    End Sub

#End Region
#Region " Data Access "

    Private Sub DataPortal_Fetch()

      ' Unlocks the list and mutes change events while it fills, then restores both at the end.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm As SqlCommand = cn.Connection.CreateCommand()
          cm.CommandType = CommandType.Text
          cm.CommandTimeout = Database.DefaultReportCommandTimeOut
          ' Builds "SELECT * from [ic].[ProductUnitOfMeasureExport] ORDER BY ProductCode ,
          ' UnitOfMeasureCode ASC", where ASC applies only to the second key and the first sorts
          ' ascending by default.
          cm.CommandText = String.Format("SELECT * from {0} ORDER BY {1} , {2} ASC ", "[ic].[ProductUnitOfMeasureExport]", "ProductCode", "UnitOfMeasureCode")

          Using dr As New ExtendedSafeDataReader(cm.ExecuteReader())
            Do While dr.Read()
              Me.Add(ProductUnitOfMeasureExportInfo.GetObject(dr))
            Loop
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class
End Namespace
