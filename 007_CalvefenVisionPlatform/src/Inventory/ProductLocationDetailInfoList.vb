' A read-only child list of product location detail rows, loaded through the CSLA data portal as a
' child of another object. Both GetList overloads end in Child_Fetch, which runs a stored
' procedure with a product id and a unit-of-measure id and turns each returned row into a
' ProductLocationDetailInfo. The list is unlocked, and its change notifications are silenced, only
' while rows are being loaded.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Reporting

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductLocationDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductLocationDetailInfoList, ProductLocationDetailInfo)

#Region " Business Methods "

        Public Sub New()

        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Gets a read-only list of ProductLocation.
        ''' </summary>
        Friend Shared Function GetList(ByVal ProductId As Integer) As ProductLocationDetailInfoList
            ' Uses the same fetch as the two-argument overload, passing 0 as the unit-of-measure
            ' id.
            Return DataPortal.FetchChild(Of ProductLocationDetailInfoList)(ProductId, 0)
        End Function

        Friend Shared Function GetList(ByVal ProductId As Integer, ByVal UnitOfMeasureId As Integer) As ProductLocationDetailInfoList
            Return DataPortal.FetchChild(Of ProductLocationDetailInfoList)(ProductId, UnitOfMeasureId)
        End Function

#End Region

#Region " Data Access "
        ''' <summary>
        ''' Loads a collection of ProductLocationDetailInfo objects.
        ''' </summary>
        Private Sub Child_Fetch(ByVal ProductId As Integer, ByVal UnitOfMeasureId As Integer)

            ' Once loaded the list is read-only, so it has to be opened for Add while rows are
            ' appended. Notifications are also suppressed so that listeners don't react to each
            ' row; both settings are put back after the loop.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[getProductLocationDetailInfo]"
                        ' Parameters

                        .Parameters.AddWithValue("@ProductId", ProductId)
                        .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasureId)

                        ' Each row becomes one item, in the order the procedure returns them. If
                        ' no rows come back, the list is empty.
                        Using dr = New ExtendedSafeDataReader(.ExecuteReader)

                            While dr.Read
                                Me.Add(ProductLocationDetailInfo.GetObject(dr))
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
