' Builds the read-only list of price-scale rows for one structured product by joining the product
' price table to the price scale table and turning each row into a
' StructuredProductPriceDetailInfo. Both GetList overloads reach Child_Fetch through the data
' portal; the one-argument form passes a unit of measure of 0, tax-exclusive pricing and tax code
' 0. Child_Fetch resolves the unit-of-measure factor once and hands it, with the tax flag and
' code, to every item.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class StructuredProductPriceDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of StructuredProductPriceDetailInfoList, StructuredProductPriceDetailInfo)

#Region " Properties "
#End Region

#Region " Constructors "
#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal StructuredProductId As Integer) As StructuredProductPriceDetailInfoList
            ' Unit of measure 0 normally finds no match in GetUnitOfMeasureFactor, which gives a
            ' factor of 1; tax code 0 makes each item use the default taxable tax code.
            Return DataPortal.FetchChild(Of StructuredProductPriceDetailInfoList)(New Object() {StructuredProductId, 0, False, 0})
        End Function

        Friend Shared Function GetList(ByVal StructuredProductId As Integer, ByVal UnitOfMeasureId As Integer, ByVal TaxInclusive As Boolean, ByVal TaxCodeId As Integer) As StructuredProductPriceDetailInfoList

            Return DataPortal.FetchChild(Of StructuredProductPriceDetailInfoList)(New Object() {StructuredProductId, UnitOfMeasureId, TaxInclusive, TaxCodeId})

        End Function

#End Region

#Region " Data Access "
        Private Sub Child_Fetch(ByVal StructuredProductId As Integer, ByVal UnitOfMeasureId As Integer, ByVal taxInclusive As Boolean, ByVal TaxCodeId As Integer)

            ' The list is unlocked so Add works, and change notifications are muted while loading;
            ' both are restored at the end of the method.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                'Optimise the Price Book Details by defining the Unit Of Measure Factor before
                'Creating the Detail Item Level Markup items. This will save a extra database hits
                'To the Items Header Information
                Dim UnitOfMeasureFactor As Decimal = Inventory.StructuredProductDetailInfo.GetObject(StructuredProductId).StructuredProductUnitOfMeasures.GetUnitOfMeasureFactor(UnitOfMeasureId)

                Using cm As SqlClient.SqlCommand = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    ' Only table and column names go through String.Format, while the product id
                    ' is a SQL parameter; with no ORDER BY, items appear in whatever order the
                    ' server returns.
                    cm.CommandText = String.Format("SELECT * " & _
                                                   vbNewLine & "                              FROM {0} PP " & _
                                                   vbNewLine & "                              INNER JOIN {1} PS ON PS.{2} = PP.{3} " & _
                                                   vbNewLine & "                              WHERE PP.{4} = @StructuredProductId", _
                                                    "[ic].[StructuredProductPrice]", _
                                                    "[ic].[PriceScale]", _
                                                    "PriceScaleId", _
                                                    "PriceScaleId", _
                                                    "StructuredProductId")


                    cm.Parameters.AddWithValue("@StructuredProductId", StructuredProductId)

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)

                        While dr.Read
                            Me.Add(StructuredProductPriceDetailInfo.GetObject(dr, UnitOfMeasureFactor, taxInclusive, TaxCodeId))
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
