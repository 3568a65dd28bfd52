' A read-only list of one meter's charge breaks, loaded in ascending SortOrder, that prices a
' quantity. GetChargeBreakUnitCharge walks the lines in that order and keeps the last one whose
' lower bound (Quantity minus Variance) does not exceed the quantity. CalculateCharge multiplies
' the quantity by that unit charge and rounds the result to the user's currency decimals.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Service

    ''' <summary>
    ''' Represents a collection of <see cref="MeterChargeBreakDetailInfo"/> 
    ''' entries.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class MeterChargeBreakDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of MeterChargeBreakDetailInfoList, MeterChargeBreakDetailInfo)

#Region " Construction "

        ''' <summary>
        ''' Creates a new instance of the <see cref="MeterChargeBreakDetailInfoList"/>
        ''' type.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region " Shared Methods "

        ''' <summary>
        ''' Gets the list of <see cref="MeterChargeBreakDetailInfo"/> matching the criteria.
        ''' </summary>
        Friend Shared Function GetList(MeterId As Integer) As MeterChargeBreakDetailInfoList

            Return DataPortal.FetchChild(Of MeterChargeBreakDetailInfoList)(MeterId)

        End Function

#End Region

#Region " Methods "

        Friend Function CalculateCharge(Quantity As Decimal) As Decimal

            ' Zero or negative quantities cost nothing, and the break lines are never consulted.
            If Quantity <= 0 Then
                Return 0
            Else
                ' The result is rounded away from zero to the currency's decimal places. With two
                ' decimals, 3 × 0.3333 = 0.9999 becomes 1.00.
                Return Math.Round(Quantity * Me.GetChargeBreakUnitCharge(Quantity), UserDefaultManager.GetManager().CM.Currency.Decimals, MidpointRounding.AwayFromZero)
            End If

        End Function

        Friend Function GetChargeBreakUnitCharge(Quantity As Decimal) As Decimal

            Dim applicableCharge As MeterChargeBreakDetailInfo = Nothing
            For Each breakLine In Me
                ' This relies on the lines being in SortOrder. Take lines (0, variance 0, charge
                ' 2.00) and (100, variance 5, charge 1.50). For 96, both lower bounds (0 and 95)
                ' are at most 96, so 1.50 applies. For 94, the loop stops at the second line and
                ' 2.00 applies.
                If breakLine.Quantity - breakLine.Variance > Quantity Then
                    Exit For
                End If
                applicableCharge = breakLine
            Next

            ' An empty list, or a quantity below the first line's lower bound, yields a unit
            ' charge of 0.
            If applicableCharge IsNot Nothing Then
                Return applicableCharge.Charge
            Else
                Return 0
            End If

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetches the data from the database based on the specified criteria.
        ''' </summary>
        Private Overloads Sub Child_Fetch(MeterId As Integer)

            ' The list is unlocked and ListChanged events are suppressed while rows are added.
            ' Both settings are restored after loading.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' The meter id goes in as a parameter. ORDER BY SortOrder supplies the
                    ' ordering that GetChargeBreakUnitCharge's early exit depends on.
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf &
                                                    "                              FROM {0} " & vbCrLf &
                                                    "                              WHERE {1} = @Id " & vbCrLf &
                                                    "                              ORDER BY {2} ASC", _
                    New Object() {"[sv].[MeterChargeBreak]", _
                    "MeterId", _
                    "SortOrder"})
                    cmd.Parameters.AddWithValue("@Id", MeterId)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While edr.Read()
                            Me.Add(MeterChargeBreakDetailInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
