' Loads the units of measure defined for one structured product, joined to the unit-of-measure
' table, into a read-only list of ProductUnitOfMeasureDetailInfo, and answers factor lookups by
' unit id. GetList reaches Child_Fetch through the data portal. Child_Fetch sorts the rows so that
' the first one loaded is passed to every later item as its base unit. The price list calls
' GetUnitOfMeasureFactor to scale its prices.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class StructuredProductUnitOfMeasureDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of StructuredProductUnitOfMeasureDetailInfoList, ProductUnitOfMeasureDetailInfo)

#Region " Properties "
#End Region

#Region " Constructors "
#End Region

#Region " Factory Methods "

        Friend Shared Function GetList(ByVal StructuredProductId As Integer) As StructuredProductUnitOfMeasureDetailInfoList
            Return DataPortal.FetchChild(Of StructuredProductUnitOfMeasureDetailInfoList)(New Object() {StructuredProductId})
        End Function

#End Region


        ''' <summary>
        ''' Returns the factor of the first item whose Id matches, or 1 when none does, so an
        ''' unknown or 0 id leaves prices unscaled; e.g. items {5 → 12, 7 → 1} and a lookup of 9
        ''' give 1.
        ''' </summary>
        Public Function GetUnitOfMeasureFactor(ByVal UnitOfMesasureId As Integer) As Decimal
            Dim Uom As ProductUnitOfMeasureDetailInfo = Me.FirstOrDefault(Function(obj) obj.Id = UnitOfMesasureId)
            Return If(Uom Is Nothing, 1, Uom.UnitOfMeasureFactor)
        End Function

#Region " Data Access "
        Private Sub Child_Fetch(ByVal StructuredProductId As Integer)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm As SqlClient.SqlCommand = mgr.Connection.CreateCommand

                    cm.CommandType = CommandType.Text
                    ' Rows come ordered by the descending result of the
                    ' [ic].[getProductUnitOfMeasureBaseUnitCount] function, which decides which
                    ' unit becomes the base passed to all the others.
                    cm.CommandText = String.Format("SELECT * " & _
                                                    vbNewLine & "                                FROM {0} PUOM " & _
                                                    vbNewLine & "                               INNER JOIN {1} UOM " & _
                                                    vbNewLine & "                                  ON PUOM.{2} = UOM.{3} " & _
                                                    vbNewLine & "                               WHERE {4} = @StructuredProductId " & _
                                                    vbNewLine & "                               ORDER BY [ic].[getProductUnitOfMeasureBaseUnitCount](PUOM.{5}) DESC", _
                                                    "[ic].[StructuredProductUnitOfMeasure]", _
                                                    "[ic].[UnitOfMeasure]", _
                                                    "UnitOfMeasureId", _
                                                    "UnitOfMeasureId", _
                                                    "StructuredProductId", _
                                                    "UnitOfMeasureId")

                    cm.Parameters.AddWithValue("@StructuredProductId", StructuredProductId)

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)

                        ' Starts as Nothing, so the first item is built without a base unit.
                        Dim oBaseUnit As ProductUnitOfMeasureDetailInfo = Nothing
                        While dr.Read

                            ' Each item after the first receives the first loaded item as
                            ' oBaseUnit; Me(0) is that item only because the list is empty when
                            ' the fetch begins.
                            Me.Add(ProductUnitOfMeasureDetailInfo.GetObject(dr, oBaseUnit))

                            'First time around define the base unit of measure
                            If oBaseUnit Is Nothing Then oBaseUnit = Me(0)

                        End While

                    End Using
                End Using
            End Using

            ' Relocks the list and re-enables change events once every row has been added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
