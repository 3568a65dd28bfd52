' A read-only list of SalesOrderManufactureLineInfo built through the CSLA data portal. It is
' filled either from a reader the caller already holds or by running a stored procedure for one
' sales order. Both Child_Fetch overloads unlock the list, turn off change notifications, add one
' item per row, and then lock it and turn notifications back on.
Namespace Inventory.Transaction

    <Serializable()>
    Public NotInheritable Class SalesOrderManufactureLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of SalesOrderManufactureLineInfoList, SalesOrderManufactureLineInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Runs its own query. CustomerId is not sent to the database; it is stamped on each line.
        ''' </summary>
        Friend Shared Function GetList(ByVal SalesOrderId As Integer,
                                       ByVal CustomerId As Integer) As SalesOrderManufactureLineInfoList

            Return Csla.DataPortal.FetchChild(Of SalesOrderManufactureLineInfoList)(SalesOrderId, CustomerId)

        End Function

        ''' <summary>
        ''' Reads every remaining row from the reader's current position.
        ''' </summary>
        Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader,
                                       ByVal CustomerId As Integer) As SalesOrderManufactureLineInfoList

            Return Csla.DataPortal.FetchChild(Of SalesOrderManufactureLineInfoList)(edr, CustomerId)

        End Function

        Private Shared Function GetList() As SalesOrderManufactureLineInfoList

            Return Nothing

        End Function

#End Region

#Region " Constructor "

        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader,
                                ByVal CustomerId As Integer)

            ' The list has to be unlocked for Add to succeed, and notifications are suppressed
            ' during the bulk load.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            With edr

                ' Each Read moves to the next row before that row is turned into a line.
                While .Read
                    Me.Add(SalesOrderManufactureLineInfo.GetObject(edr, CustomerId))
                End While

            End With

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

        Private Sub Child_Fetch(ByVal SalesOrderId As Integer, ByVal CustomerId As Integer)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cn = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cm = cn.Connection.CreateCommand

                    ' The stored procedure takes only the sales order id.
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[getSalesOrderLinesForManufacturing]"

                    cm.Parameters.AddWithValue("@SalesOrderId", SalesOrderId)

                    Using edr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)

                        ' Moves past the first result set, so only rows of the next set become
                        ' lines.
                        edr.NextResult()
                        While edr.Read
                            Me.Add(SalesOrderManufactureLineInfo.GetObject(edr, CustomerId))
                        End While

                    End Using

                End Using

            End Using

            ' Locks the list and restores change notifications once loading has finished.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
