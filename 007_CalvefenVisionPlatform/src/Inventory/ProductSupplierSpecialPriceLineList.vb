' Builds the collection of special price lines by reading every remaining row of a data reader,
' turning each row into a line through the child data portal. The parent positions the reader on
' the right result set beforehand and later saves the list through its field manager.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()>
    Public Class ProductSupplierSpecialPriceLineList
        Inherits CalvefenBusinessListBase(Of ProductSupplierSpecialPriceLineList, ProductSupplierSpecialPriceLine)

        Private Sub New()
            ' require use of factory methods
        End Sub

#Region "Data Access"

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As ProductSupplierSpecialPriceLineList
            Return DataPortal.FetchChild(Of ProductSupplierSpecialPriceLineList)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' Change notifications are off during loading so that no event fires for each added
            ' row. They are turned back on once the reader is exhausted.
            Me.RaiseListChangedEvents = False
            While edr.Read()
                MyBase.Add(ProductSupplierSpecialPriceLine.GetObject(edr))
            End While
            Me.RaiseListChangedEvents = True
        End Sub
#End Region

    End Class
End Namespace
