' Loads the charge breaks of a service model meter into two lists: a read-only list of info
' objects, and an editable list of business objects. Both read rows from the service model charge
' break table by meter id. The editable list can also be filled from a meter's own charge break
' table; that marks it as coming from a meter, and from then on it refuses inserts and removals.
' DataPortal.FetchChild picks the Child_Fetch overload that matches the type of the argument
' passed by each factory method.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service
    ''' <summary>
    ''' Read-only view of a service model meter's charge breaks, built only through GetList.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceModelMeterChargeBreakDetailInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceModelMeterChargeBreakDetailInfoList, ServiceModelMeterChargeBreakDetailInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method Loads a <see cref="ServiceModelMeterChargeBreakDetailInfoList" /> collection.
        ''' </summary>
        ''' <returns>An instance of the <see cref="ServiceModelMeterChargeBreakDetailInfoList" /> collection.</returns>
        Friend Shared Function GetList(ServiceModelMeterId As Integer) As ServiceModelMeterChargeBreakDetailInfoList
            ' Passing an Integer routes the data portal to the Child_Fetch(Integer) overload
            ' below.
            Return DataPortal.FetchChild(Of ServiceModelMeterChargeBreakDetailInfoList)(ServiceModelMeterId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="ServiceModelMeterChargeBreakDetailInfoList" /> collection from the database.
        ''' </summary>
        ''' <param name="ServiceModelMeterId">The identifier of the service model meter to load.</param>
        Private Sub Child_Fetch(ServiceModelMeterId As Integer)
            ' The list must be writable while rows are added, and change events are muted so bound
            ' consumers are not notified once per row; both settings are restored after the reader
            ' is drained.
            IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Dim sql As String
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' Only the table and column names are formatted in, and they are fixed
                    ' literals; the meter id goes in as a parameter, and ORDER BY SortOrder sets
                    ' the order of the list.
                    sql = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id 
                              ORDER BY {2} ASC",
                              "[sv].[ServiceModelMeterChargeBreak]",
                              "ServiceModelMeterId",
                              "SortOrder")
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@Id", ServiceModelMeterId)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceModelMeterChargeBreakDetailInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Editable charge breaks for a service model meter, either loaded for that meter or copied
    ''' from a meter.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceModelMeterChargeBreakList
        Inherits CalvefenBusinessListBase(Of ServiceModelMeterChargeBreakList, ServiceModelMeterChargeBreak)

#Region " Properties "

        ''' <summary>
        ''' Set by NewList or by the meter overload of Child_Fetch; when True, InsertItem and
        ''' RemoveItem throw.
        ''' </summary>
        Private _IsFromMeter As Boolean = False
        Public ReadOnly Property IsFromMeter As Boolean
            Get
                Return _IsFromMeter
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the parent is missing or is not a ServiceModelMeter.
        ''' </summary>
        Friend ReadOnly Property RootParent As ServiceModelMeter
            Get
                Return TryCast(Parent, ServiceModelMeter)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Add goes through InsertItem, so on a list from a meter this throws before the new item
        ''' is returned.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim chargeBreak = ServiceModelMeterChargeBreak.NewObject()
            Me.Add(chargeBreak)
            Return chargeBreak
        End Function

        ''' <summary>
        ''' Insert calls, Add calls and AddNew calls all pass through here, so this one check blocks
        ''' every way of adding to a meter-sourced list.
        ''' </summary>
        Protected Overrides Sub InsertItem(index As Integer, item As ServiceModelMeterChargeBreak)
            If IsFromMeter Then Throw New InvalidOperationException("Cannot insert a charge break if the list is from a meter")
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            If IsFromMeter Then Throw New InvalidOperationException("Cannot remove a charge break if the list is from a meter")
            MyBase.RemoveItem(index)
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Keeps construction inside the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Factory method Loads a <see cref="ServiceModelMeterChargeBreakList" /> collection.
        ''' </summary>
        ''' <returns>An instance of the <see cref="ServiceModelMeterChargeBreakList" /> collection.</returns>
        Friend Shared Function GetList(ServiceModelMeterId As Integer) As ServiceModelMeterChargeBreakList
            Return DataPortal.FetchChild(Of ServiceModelMeterChargeBreakList)(ServiceModelMeterId)
        End Function

        ''' <summary>
        ''' Passing a MeterDetailInfo routes to the Child_Fetch(MeterDetailInfo) overload, which
        ''' always leaves the list flagged as from a meter.
        ''' </summary>
        Friend Shared Function GetMeterList(Meter As MeterDetailInfo) As ServiceModelMeterChargeBreakList
            Return DataPortal.FetchChild(Of ServiceModelMeterChargeBreakList)(Meter)
        End Function

        ''' <summary>
        ''' The flag is set after creation, so a list made with True stays empty and cannot take any
        ''' items.
        ''' </summary>
        Friend Shared Function NewList(Optional IsFromMeter As Boolean = False) As ServiceModelMeterChargeBreakList
            Dim list = DataPortal.CreateChild(Of ServiceModelMeterChargeBreakList)()
            list._IsFromMeter = IsFromMeter
            Return list
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="ServiceModelMeterChargeBreakList" /> collection from the database.
        ''' </summary>
        ''' <param name="ServiceModelMeterId">The identifier of the service model meter to load.</param>
        Private Sub Child_Fetch(ServiceModelMeterId As Integer)
            Dim sql As String
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    sql = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id 
                              ORDER BY {2} ASC",
                              "[sv].[ServiceModelMeterChargeBreak]",
                              "ServiceModelMeterId",
                              "SortOrder")
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@Id", ServiceModelMeterId)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' False marks items read from the service model table; the meter
                            ' overload passes True instead.
                            Me.Add(ServiceModelMeterChargeBreak.GetObject(dr, False))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Loads a <see cref="ServiceModelMeterChargeBreakList" /> collection from the database.
        ''' </summary>
        ''' <param name="Meter">The meter whose charge breaks to load.</param>
        Private Sub Child_Fetch(Meter As MeterDetailInfo)
            ' An invalid meter yields an empty list that is still locked as from a meter, with no
            ' database call.
            If Not Meter.IsValid Then
                _IsFromMeter = True
                Return
            End If

            Dim sql As String
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    sql = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id 
                              ORDER BY {2} ASC",
                              "[sv].[MeterChargeBreak]",
                              "MeterId",
                              "SortOrder")
                    cmd.CommandText = sql
                    ' Rows are matched on the meter's own id in the MeterChargeBreak table, not on
                    ' a service model meter id.
                    cmd.Parameters.AddWithValue("@Id", Meter.Id)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceModelMeterChargeBreak.GetObject(dr, True))
                        End While
                    End Using
                End Using
            End Using
            ' Set only after loading, because each Add above goes through InsertItem, which would
            ' throw if the flag were already True.
            _IsFromMeter = True
        End Sub

#End Region

    End Class

End Namespace
