' Builds the list of price scale update rows. It calls a stored procedure with the product, group
' and sort code filters, the price method, the source and destination scale ids and the add flag,
' then turns each returned row into a child item. The percentage is never sent to the database; it
' is handed to each item, which applies it to that row's source price.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory

<Serializable()> _
Public Class PriceScaleUpdateWizardInfoList
    Inherits CalvefenBusinessListBase(Of PriceScaleUpdateWizardInfoList, PriceScaleUpdateWizardInfo)

#Region " Business Methods "

#End Region

#Region " CSLA Framework Usage "

#Region " Factory Methods "

    Private Sub New()
        'require use of factory methods 
    End Sub

    Public Shared Function GetList(products As String, productGroups As String, sortCodes As String, priceMethod As PriceScaleUpdateWizard.PriceScaleUpdatePriceMethod, percentage As Decimal, sourcePriceScaleId As Integer, destinationpriceScaleId As Integer, addPriceScale As Boolean) As PriceScaleUpdateWizardInfoList
        Return DataPortal.FetchChild(Of PriceScaleUpdateWizardInfoList)(products, productGroups, sortCodes, priceMethod, percentage, sourcePriceScaleId, destinationpriceScaleId, addPriceScale)
    End Function

    Private Sub Child_Fetch(products As String, productGroups As String, sortCodes As String, priceMethod As PriceScaleUpdateWizard.PriceScaleUpdatePriceMethod, percentage As Decimal, sourcePriceScaleId As Integer, destinationPriceScaleId As Integer, addPriceScale As Boolean)
        ' Change notifications are switched off while rows are added one at a time, and switched
        ' back on once the reader and connection have been closed.
        RaiseListChangedEvents = False

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[ic].[getPriceScaleUpdateWizard]"

                ' The three filter strings are passed with the AddTableParameter extension, while
                ' the scalar options use AddWithValue.
                cm.Parameters.AddTableParameter("@ProductId", products)
                cm.Parameters.AddTableParameter("@ProductGroupId", productGroups)
                cm.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                cm.Parameters.AddWithValue("@PriceMethod", priceMethod)
                cm.Parameters.AddWithValue("@SourcePriceScaleId", sourcePriceScaleId)
                cm.Parameters.AddWithValue("@DestinationPriceScaleId", destinationPriceScaleId)
                cm.Parameters.AddWithValue("@AddPriceScale", addPriceScale)

                Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While edr.Read
                        ' Each item receives the destination scale id as its own PriceScaleId;
                        ' here the source scale id reaches only the procedure. Items keep the
                        ' order in which the procedure returns its rows.
                        Add(PriceScaleUpdateWizardInfo.GetObject(edr, percentage, destinationPriceScaleId))
                    End While

                End Using

            End Using
        End Using

        RaiseListChangedEvents = True
    End Sub

#End Region

#End Region


End Class

End Namespace
