' Holds a read-only list of charge break tiers for one service item meter and prices a quantity
' against them. Rows are loaded in ascending SortOrder, and that order matters: the tier lookup
' walks the list from the start and stops at the first tier whose threshold is above the quantity.
' CalculateCharge multiplies the quantity by the chosen tier's unit charge, then rounds the
' result.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceItemMeterChargeBreakDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemMeterChargeBreakDetailInfoList, ServiceItemMeterChargeBreakDetailInfo)

#Region " Authorization "

#End Region

#Region " Properties "

#End Region

#Region " Shared Methods "

        ''' <summary>
        ''' The data portal routes this call to Child_Fetch with the same meter id.
        ''' </summary>
        Friend Shared Function GetList(ByVal ServiceItemMeterId As Integer) As ServiceItemMeterChargeBreakDetailInfoList
            Return DataPortal.FetchChild(Of ServiceItemMeterChargeBreakDetailInfoList)(ServiceItemMeterId)
        End Function

#End Region

#Region " Public Methods "

        Friend Function CalculateCharge(ByVal Quantity As Decimal) As Decimal
            ' A zero or negative quantity costs nothing, and no tier lookup is made.
            If Quantity <= 0 Then Return 0
            ' Rounds to the currency decimal count and sends midpoints away from zero. With 2
            ' decimals, 1 × 0.125 gives 0.13, where banker's rounding would give 0.12.
            Return Decimal.Round(Quantity * GetChargeBreakUnitCharge(Quantity), UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' A tier's threshold is its Quantity minus its Variance. Tiers {0→5, 10 with variance 1→4,
        ''' 50→3}: quantity 9 reaches 9 and gets 4; quantity 8 stops at 9 and gets 5. An empty list,
        ''' or a first threshold above the quantity, returns 0.
        ''' </summary>
        Friend Function GetChargeBreakUnitCharge(ByVal Quantity As Decimal) As Decimal
            Dim result As ServiceItemMeterChargeBreakDetailInfo = Nothing
            For Each item As ServiceItemMeterChargeBreakDetailInfo In Me
                If (item.Quantity - item.Variance) > Quantity Then
                    Exit For
                End If
                result = item
            Next
            If Not result Is Nothing Then Return result.Charge
            Return 0
        End Function

#End Region

#Region " Private Methods "

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal ServiceItemMeterId As Integer)

            ' The list is unlocked so that Add works, and change events are muted while it loads.
            ' Both are restored afterwards.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * " & _
                                                    "FROM {0} " & _
                                                    "WHERE {1} = @Id " & _
                                                    "ORDER BY {2} ASC", "[sv].[ServiceItemMeterChargeBreak]", _
                                                                        "ServiceItemMeterId", _
                                                                        "SortOrder")
                    cmd.Parameters.AddWithValue("@Id", ServiceItemMeterId)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            Me.Add(ServiceItemMeterChargeBreakDetailInfo.GetObject(dr))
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
