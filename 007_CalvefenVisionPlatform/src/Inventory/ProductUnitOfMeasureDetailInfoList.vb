' Holds the units of measure set up for one product and answers conversion questions about them.
' Child_Fetch loads the joined rows with the default unit first and hands that first item to every
' later row as its default, so each item's UnitOfMeasureFactor is relative to it. BaseUOM, the
' factor lookups and the family test all read from this in-memory list together with the shared
' unit cache.
Imports System.Linq
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

  <Serializable()> Public NotInheritable Class ProductUnitOfMeasureDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductUnitOfMeasureDetailInfoList, ProductUnitOfMeasureDetailInfo)

#Region " Properties and Methods "

    Public ReadOnly Property BaseUOM() As ProductUnitOfMeasureDetailInfo
      Get
        ' Picks the first item flagged IsDefault in the database; it is Nothing when no row
        ' carries that flag.
        Return Me.FirstOrDefault(Function(obj) obj.Base)
      End Get
    End Property

    ''' <summary>
    ''' Gets the convertion factor between this units and a uom family
    ''' </summary>
    Public Function GetProductUnitOfMeasureFactor(ByVal UnitOfMesasureId As Integer) As Decimal

      Dim productUnit = Me.FirstOrDefault(Function(obj) obj.Id = UnitOfMesasureId)
      ' An id that is not among the product's units yields a neutral factor of 1 instead of
      ' Nothing.
      If productUnit Is Nothing Then
        Return 1
      Else
        Return productUnit.UnitOfMeasureFactor
      End If

    End Function

    ''' <summary>
    ''' Test to see if a units is in the family of units
    ''' </summary>
    Public Function InProductUnitOfMeasureFamily(ByVal UnitOfMeasureId As Integer) As Boolean
      Dim uom = DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasureId)
      ' Two units belong to the same family when their BaseQuantityUnitOfMeasureId values match;
      ' the comparison is made against the product's base unit.
      Return uom.BaseQuantityUnitOfMeasureId = Me.BaseUOM.UnitOfMeasureDetails.BaseQuantityUnitOfMeasureId
    End Function

    Public Function GetUnitOfMeasureFactorRatio(ByVal UnitOfMeasureId As Integer) As Decimal?
      If Me.InProductUnitOfMeasureFamily(UnitOfMeasureId) Then
        Dim factorUnitOfMeasure = DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasureId)
        ' Base unit quantity divided by the requested unit's quantity: a base of 1 and a requested
        ' unit of 12 gives 1/12, about 0.0833. Units outside the family give Nothing rather than a
        ' ratio.
        Return Me.BaseUOM.UnitOfMeasureDetails.BaseQuantity / factorUnitOfMeasure.BaseQuantity
      Else
        Return Nothing
      End If
    End Function

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(ByVal ProductId As Integer) As ProductUnitOfMeasureDetailInfoList
      Return DataPortal.FetchChild(Of ProductUnitOfMeasureDetailInfoList)(ProductId)
    End Function

#End Region

#Region " Data Methods "

    Private Sub Child_Fetch(ByVal ProductId As Integer)

      IsReadOnly = False
      RaiseListChangedEvents = False

      Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = CM.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.Text
            ' Sorting on IsDefault descending puts the default unit first, then the base-unit
            ' count function sorts the rest descending; the loop below relies on row 0 being that
            ' default.
            .CommandText = String.Format("SELECT * FROM {0} PUOM" &
                                        " INNER JOIN {1} UOM ON PUOM.{2} = UOM.{3}" &
                                        " WHERE {4} = @ProductId" &
                                        " ORDER BY PUOM.{6} DESC, {5}(PUOM.{2}) DESC",
                                        "[ic].[ProductUnitOfMeasure]",
                                        "[ic].[UnitOfMeasure]",
                                        "UnitOfMeasureId",
                                        "UnitOfMeasureId",
                                        "ProductId",
                                        "[ic].[getProductUnitOfMeasureBaseUnitCount]",
                                        "IsDefault")
            .Parameters.AddWithValue("@ProductId", ProductId)
            Using dr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
              Dim base As ProductUnitOfMeasureDetailInfo = Nothing
              While dr.Read()
                Me.Add(ProductUnitOfMeasureDetailInfo.GetObject(dr, base))
                If base Is Nothing Then
                  ' After the first Add, Me(0) is the first row, and every following row receives
                  ' it as its default unit.
                  base = Me(0)
                End If
              End While
            End Using
          End With
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
