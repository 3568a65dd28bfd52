' Holds the editable charge breaks of a service item meter. The list can be filled in three ways:
' from the item meter's own rows, from a meter's rows, or by copying model meter charge breaks
' through AddRange. Filling it from a meter sets the IsFromMeter flag. After that, InsertItem and
' RemoveItem throw, so the list can no longer be edited.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceItemMeterChargeBreakList
        Inherits CalvefenBusinessListBase(Of ServiceItemMeterChargeBreakList, ServiceItemMeterChargeBreak)

#Region " Authorization "

#End Region

#Region " Properties "

        ''' <summary>
        ''' Its backing field, _IsFromMeter, is set only by NewList and by the meter fetch. Add goes
        ''' through InsertItem, so a list with this flag set rejects every addition, including
        ''' AddNewCore and AddRange.
        ''' </summary>
        Public ReadOnly Property IsFromMeter As Boolean = False

        ''' <summary>
        ''' Returns Nothing when the parent is missing or is not a ServiceItemMeter.
        ''' </summary>
        Friend ReadOnly Property RootParent As ServiceItemMeter
            Get
                Return TryCast(Me.Parent, ServiceItemMeter)
            End Get
        End Property

#End Region

#Region " Constructor "

        Protected Overrides Function AddNewCore() As Object
            Dim item As ServiceItemMeterChargeBreak = ServiceItemMeterChargeBreak.NewObject
            Add(item)
            Return item
        End Function

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ServiceItemMeterChargeBreak)
            If IsFromMeter Then Throw New InvalidOperationException("Cannot insert a charge break if the list is from a meter")
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            If IsFromMeter Then Throw New InvalidOperationException("Cannot remove a charge break if the list is from a meter")
            MyBase.RemoveItem(index)
        End Sub

#End Region

#Region " Shared Methods "

        ''' <summary>
        ''' Copies Quantity, Charge and Variance from each source tier into a new charge break, with
        ''' change events muted. The Finally block restores the caller's event setting even if an
        ''' Add throws, for example on a from-meter list.
        ''' </summary>
        Friend Shadows Sub AddRange(ByVal source As ServiceModelMeterChargeBreakDetailInfoList)
            Dim oldRaise As Boolean = Me.RaiseListChangedEvents
            Try
                Me.RaiseListChangedEvents = False
                For Each item As ServiceModelMeterChargeBreakDetailInfo In source
                    Dim newItem As ServiceItemMeterChargeBreak = ServiceItemMeterChargeBreak.NewObject
                    newItem.Quantity = item.Quantity
                    newItem.Charge = item.Charge
                    newItem.Variance = item.Variance
                    Me.Add(newItem)
                Next
            Finally
                Me.RaiseListChangedEvents = oldRaise
            End Try
        End Sub

#End Region

#Region " Public Methods "

#End Region

#Region " Private Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The constructor is private, so instances come only from the shared factory methods
        ''' through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

        Friend Shared Function GetList(ByVal ServiceItemMeterId As Integer) As ServiceItemMeterChargeBreakList
            Return DataPortal.FetchChild(Of ServiceItemMeterChargeBreakList)(ServiceItemMeterId)
        End Function

        ''' <summary>
        ''' The data portal routes this call to the Child_Fetch overload that takes a
        ''' MeterDetailInfo.
        ''' </summary>
        Friend Shared Function GetMeterList(ByVal Meter As MeterDetailInfo) As ServiceItemMeterChargeBreakList
            Return DataPortal.FetchChild(Of ServiceItemMeterChargeBreakList)(Meter)
        End Function

        Friend Shared Function NewList(Optional IsFromMeter As Boolean = False) As ServiceItemMeterChargeBreakList
            Dim list As ServiceItemMeterChargeBreakList = DataPortal.CreateChild(Of ServiceItemMeterChargeBreakList)()
            ' With True, the list is locked before any items are added, so it stays empty.
            list._IsFromMeter = IsFromMeter
            Return list
        End Function

        Private Sub Child_Fetch(ByVal ServiceItemMeterId As Integer)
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
                            ' Item meter rows are read with False as GetObject's second argument.
                            ' Rows from a meter use True.
                            Me.Add(ServiceItemMeterChargeBreak.GetObject(dr, False))
                        End While

                    End Using

                End Using

            End Using
        End Sub

        Private Sub Child_Fetch(ByVal Meter As MeterDetailInfo)

            ' Do nothing
            If Not Meter.IsValid Then
                ' An invalid meter yields an empty list that is still locked as coming from a
                ' meter.
                _IsFromMeter = True
                Return
            End If

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Reads the meter's own charge break rows by MeterId, in SortOrder, rather
                    ' than rows belonging to an item meter.
                    cmd.CommandText = String.Format("SELECT * " & _
                                                    "FROM {0} " & _
                                                    "WHERE {1} = @Id " & _
                                                    "ORDER BY {2} ASC", "[sv].[MeterChargeBreak]", _
                                                                        "MeterId", _
                                                                        "SortOrder")
                    cmd.Parameters.AddWithValue("@Id", Meter.Id)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            Me.Add(ServiceItemMeterChargeBreak.GetObject(dr, True))
                        End While

                    End Using

                End Using

            End Using
            ' The flag is set only after loading. Each Add passes through InsertItem, which would
            ' throw if the flag were already set.
            _IsFromMeter = True
        End Sub

#End Region

    End Class

End Namespace
