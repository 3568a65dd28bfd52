Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Inventory
<Serializable()>
Public NotInheritable Class ProductPriceDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductPriceDetailInfoList, ProductPriceDetailInfo)

#Region " Business Methods "

#End Region

#Region " Constructors and Methods "

    Public Sub New()
    End Sub

    ' Method for creating the list without taxes
    Friend Shared Function GetList(ProductId As Integer) As ProductPriceDetailInfoList
        ' Both overloads share one fetch. This one passes zero ids and False in place of unit of
        ' measure and tax values.
        Return DataPortal.FetchChild(Of ProductPriceDetailInfoList)(ProductId, 0, False, 0)
    End Function

    ' Method for creating the list with taxes
    Friend Shared Function GetList(ProductId As Integer, UnitOfMeasureId As Integer, TaxInclusive As Boolean, TaxCodeId As Integer) As ProductPriceDetailInfoList
        Return DataPortal.FetchChild(Of ProductPriceDetailInfoList)(ProductId, UnitOfMeasureId, TaxInclusive, TaxCodeId)
    End Function

#End Region

#Region " Data Access "

    'Private Method for loading the Tax Price List
    Private Sub Child_Fetch(ProductId As Integer, UnitOfMeasureId As Integer, taxInclusive As Boolean, TaxCodeId As Integer)
        ' Flag to the readonly collectionList 
        Me.IsReadOnly = False

        ' Prevents the ListChanged event being raised each time an object is added
        Me.RaiseListChangedEvents = False

        ' Connection to the database platform
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' Get the UOM factor
            Dim factor As Decimal
            ' The product is loaded only to find the unit of measure factor.
            Dim product As ProductDetailInfo = ProductDetailInfo.GetObject(ProductId)

            ' The factor is looked up once and applied to every price row below.
            factor = product.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasureId)

            ' Prices of the product joined to their price scales
            Using cmd = ctx.Connection.CreateCommand()
                With cmd
                    .CommandType = CommandType.Text
                    ' SELECT * over the join gives each row both the price columns and its scale
                    ' columns for ProductPriceDetailInfo.GetObject.
                    .CommandText = String.Format("SELECT * FROM {0} PP INNER JOIN {1} PS ON PS.{2} = PP.{3} WHERE PP.{4} = @ProductId", "[ic].[ProductPrice]", "[ic].[PriceScale]", "PriceScaleId", "PriceScaleId", "ProductId")

                    cmd.Parameters.AddWithValue("@ProductId", ProductId)

                    Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                        While dr.Read
                            ' Adds the price created from the data in the row
                            Me.Add(ProductPriceDetailInfo.GetObject(dr, factor, taxInclusive, TaxCodeId))
                        End While
                    End Using
                End With
            End Using
        End Using

        ' Locked again after loading so callers cannot add or remove prices. This happens before
        ' ListChanged events resume.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Child Classes "

#End Region

End Class
End Namespace
