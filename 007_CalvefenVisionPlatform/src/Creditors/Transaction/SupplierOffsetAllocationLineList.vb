Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction

    ''' <summary>
    ''' Editable child list of supplier offset allocation lines. A line can hold its own list of
    ''' these, so the parent is either a line or the root transaction.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SupplierOffsetAllocationLineList
        Inherits CalvefenBusinessListBase(Of SupplierOffsetAllocationLineList, SupplierOffsetAllocationLine)
        Implements ISupplierOffsetAllocationTransactionLineList

#Region " Business Methods "

        Public ReadOnly Property LineParent() As SupplierOffsetAllocationLine
            Get
                ' Nothing when the list hangs directly off the transaction rather than under a line.
                Return TryCast(Me.Parent, SupplierOffsetAllocationLine)
            End Get
        End Property

        Public ReadOnly Property RootParent As ISupplierOffsetAllocationTransaction Implements ISupplierOffsetAllocationTransactionLineList.RootParent
            Get
                ' Climbs through each parent line until it reaches the root transaction.
                If TypeOf Me.Parent Is SupplierOffsetAllocationLine Then
                    Return DirectCast(Me.Parent, SupplierOffsetAllocationLine).RootParent
                End If
                Return CType(Me.Parent, ISupplierOffsetAllocationTransaction)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Friend Shared Function NewList() As SupplierOffsetAllocationLineList
            Return DataPortal.CreateChild(Of SupplierOffsetAllocationLineList)()
        End Function

        Friend Shared Function GetList(ByVal SupplierId As Integer, ByVal ShowUnAllocated As Boolean, ByVal ShowAllocated As Boolean, ByVal AllocatedStartDate As Date, ByVal AllocatedEndDate As Date) As SupplierOffsetAllocationLineList
            Return DataPortal.FetchChild(Of SupplierOffsetAllocationLineList)(SupplierId, ShowUnAllocated, ShowAllocated, AllocatedStartDate, AllocatedEndDate)
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As SupplierOffsetAllocationLineList
            Return DataPortal.FetchChild(Of SupplierOffsetAllocationLineList)(edr)
        End Function

        Friend Shared Function GetOffsetList(ByVal TransactionId As Integer) As SupplierOffsetAllocationLineList
            Return DataPortal.FetchChild(Of SupplierOffsetAllocationLineList)(TransactionId)
        End Function

        Friend Shared Function GetOffsetList(ByVal SupplierOffsetAllocationId As Integer, ByVal ParentTransactionId As Integer) As SupplierOffsetAllocationLineList
            Return DataPortal.FetchChild(Of SupplierOffsetAllocationLineList)(SupplierOffsetAllocationId, ParentTransactionId)
        End Function

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Fetch(ByVal SupplierId As Integer, ByVal ShowUnAllocated As Boolean, ByVal ShowAllocated As Boolean, ByVal AllocatedStartDate As Date, ByVal AllocatedEndDate As Date)
            Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cnn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getParentOffsetAllocationLines]"
                    cmd.Parameters.AddWithValue("@SupplierId", SupplierId)
                    cmd.Parameters.AddWithValue("@AllocatedStartDate", AllocatedStartDate)
                    cmd.Parameters.AddWithValue("@AllocatedEndDate", AllocatedEndDate)
                    cmd.Parameters.AddWithValue("@ShowUnAllocated", ShowUnAllocated)
                    cmd.Parameters.AddWithValue("@ShowAllocated", ShowAllocated)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Load(edr, True, False)
                    End Using
                End Using
            End Using
        End Sub

        Private Overloads Sub Child_Fetch(ByVal TransactionId As Integer)
            Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cnn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getChildOffsetAllocationLines]"
                    cmd.Parameters.AddWithValue("@TransactionId", TransactionId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Load(edr, True, False)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Reads from the caller's reader at its current position to the end; the caller owns it.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            Load(edr, False, False)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal SupplierOffsetAllocationId As Integer, ByVal ParentTransactionId As Integer)
            Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cnn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [cr].[SupplierOffsetAllocationLine] WHERE SupplierOffsetAllocationId = @SupplierOffsetAllocationId " &
                                      "AND [ParentTransactionId] = @ParentTransactionId ORDER BY [SupplierOffsetAllocationLineId] ASC"
                    cmd.Parameters.AddWithValue("@SupplierOffsetAllocationId", SupplierOffsetAllocationId)
                    cmd.Parameters.AddWithValue("@ParentTransactionId", ParentTransactionId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Load(edr, False, True)
                    End Using
                End Using
            End Using
        End Sub

        Private Sub Load(ByVal edr As ExtendedSafeDataReader, ByVal isNew As Boolean, ByVal isOffsets As Boolean)
            ' List changed events are off during the bulk load so listeners are not notified per row.
            Me.RaiseListChangedEvents = False
            While edr.Read
                Me.Add(SupplierOffsetAllocationLine.GetObject(edr, isNew, isOffsets))
            End While
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
