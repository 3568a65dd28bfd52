Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data
Imports System.Data.SqlClient

Namespace Service

    ''' <summary>
    ''' Refer to the <see cref="ServiceModelProductDetailInfo"/> documentation.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceModelProductDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelProductDetailInfoList, ServiceModelProductDetailInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Gets a read-only collection of <see cref="ServiceModelProductDetailInfo"/> objects
        ''' based on the given parameter(s).
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="ServiceModelProductDetailInfo"/> collection object.</returns>
        Friend Shared Function GetList(ByVal serviceModelId As Integer) As ServiceModelProductDetailInfoList

            Return DataPortal.FetchChild(Of ServiceModelProductDetailInfoList)(serviceModelId)

        End Function

        ''' <summary>
        ''' Loads this instance from the database.
        ''' </summary>
        ''' <param name="serviceModelId">The service model id.</param>
        Private Sub Child_Fetch(ByVal serviceModelId As Integer)

            ' The list is unlocked only for the load and locked again at the end, so callers
            ' receive it read-only.
            IsReadOnly = False
            ' Events stay off during the load so bound views don't refresh once per row.
            RaiseListChangedEvents = False

            ' Call store procedure
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[sv].[getServiceModelProductDetailInfo]"
                        .Parameters.AddWithValue("@ServiceModelId", serviceModelId)
                        ' The reader is disposed when the loop ends. Each item is created from the
                        ' reader's current position.
                        Using sdr = New ExtendedSafeDataReader(.ExecuteReader)
                            While sdr.Read
                                Add(ServiceModelProductDetailInfo.GetObject(sdr))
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
