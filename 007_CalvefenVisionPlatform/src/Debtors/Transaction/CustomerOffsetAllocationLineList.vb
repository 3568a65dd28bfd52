' Holds the allocation lines of a customer offset allocation as a CSLA child list and fills it in
' one of four ways: a customer-wide stored procedure filtered by allocation state and a date
' range, a stored procedure keyed on a transaction, a reader the caller has already opened, or a
' parameterised text query keyed on an allocation and its parent transaction. Each Shared factory
' passes its arguments to the DataPortal, which calls the Child_Fetch overload whose parameter
' types match. Every fetch turns off list-changed events while rows are added and turns them back
' on afterwards. The list may sit under a line or directly under a transaction, and LineParent and
' RootParent work out which.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Debtors.Transaction

<Serializable()> _
Public NotInheritable Class CustomerOffsetAllocationLineList
    Inherits Core.CalvefenBusinessListBase(Of CustomerOffsetAllocationLineList, CustomerOffsetAllocationLine)
    Implements ICustomerOffsetAllocationTransactionLineList

#Region " Factory Methods "
    ''' <summary>
    ''' Collects the broken rules of every line into one flat list, so callers can show all line
    ''' errors together; an empty list gives an empty result.
    ''' </summary>
    Public Overloads Function GetLineBrokenRules() As List(Of Csla.Validation.BrokenRule)

        Dim brokenRules As New List(Of Csla.Validation.BrokenRule)

        For Each item As CustomerOffsetAllocationLine In Me
            brokenRules.AddRange(item.BrokenRulesCollection)
        Next

        Return brokenRules

    End Function

    Public Overloads Function HasBrokenRules() As Boolean
        ' Looks only at each line's BrokenRulesCollection and stops at the first line that has
        ' any; an empty list returns False.
        Return Me.Any(Function(obj) obj.BrokenRulesCollection.Count > 0)
    End Function

    Public ReadOnly Property LineParent() As CustomerOffsetAllocationLine
        Get
            ' Returns Nothing when the list has no parent or its parent is not a line, for example
            ' when the list hangs directly off a transaction; TypeOf on Nothing is False, so the
            ' cast is never reached without a line parent.
            If Not Me.Parent Is Nothing And TypeOf Me.Parent Is CustomerOffsetAllocationLine Then
                Return CType(Me.Parent, CustomerOffsetAllocationLine)
            Else
                Return Nothing
            End If
        End Get
    End Property


    ''' <summary>
    ''' Used by factory methods in Customer BO
    ''' </summary>
    ''' <returns>A list of CustomerOffsetAllocationLine objects</returns>
    Friend Shared Function NewList() As CustomerOffsetAllocationLineList
        ' CreateChild runs Child_Create below and gives an empty list already marked as a child.
        Return DataPortal.CreateChild(Of CustomerOffsetAllocationLineList)()
    End Function

    ''' <summary>
    ''' Used by factory methods in Customer BO
    ''' </summary>
    ''' <returns>A list of populated CustomerOffsetAllocationLine objects</returns>
    Friend Shared Function GetList(ByVal CustomerId As Integer, ByVal ShowUnAllocated As Boolean, ByVal ShowAllocated As Boolean, ByVal AllocatedStartDate As Date, ByVal AllocatedEndDate As Date) As CustomerOffsetAllocationLineList
        ' The DataPortal matches these five arguments to the five-parameter Child_Fetch, which
        ' calls the parent-lines stored procedure.
        Return DataPortal.FetchChild(Of CustomerOffsetAllocationLineList)(CustomerId, ShowUnAllocated, ShowAllocated, AllocatedStartDate, AllocatedEndDate)
    End Function

    ''' <summary>
    ''' Used by factory methods in Customer BO
    ''' </summary>
    ''' <returns>A list of populated CustomerOffsetAllocationLine objects</returns>
    Friend Shared Function GetList(ByVal edr As Data.ExtendedSafeDataReader) As CustomerOffsetAllocationLineList
        ' The reader is read from its current position to the end; this list does not dispose it,
        ' so the caller keeps ownership.
        Return DataPortal.FetchChild(Of CustomerOffsetAllocationLineList)(edr)
    End Function

    ''' <summary>
    ''' A single Integer routes to the transaction-keyed Child_Fetch; because overloads are chosen
    ''' by argument types, no other fetch may take one Integer.
    ''' </summary>
    Friend Shared Function GetOffsetList(ByVal TransactionId As Integer) As Transaction.CustomerOffsetAllocationLineList
        Return DataPortal.FetchChild(Of CustomerOffsetAllocationLineList)(TransactionId)
    End Function

    ''' <summary>
    ''' Two Integers route to the allocation-keyed Child_Fetch, which runs a text query instead of a
    ''' stored procedure.
    ''' </summary>
    Friend Shared Function GetOffsetList(ByVal CustomerOffsetAllocationId As Integer, ByVal ParentTransactionId As Integer) As Transaction.CustomerOffsetAllocationLineList
        Return DataPortal.FetchChild(Of CustomerOffsetAllocationLineList)(CustomerOffsetAllocationId, ParentTransactionId)
    End Function

    ''' <summary>
    ''' Private, so instances come only through the factories and the DataPortal.
    ''' </summary>
    Private Sub New()
        ' prevent direct creation
    End Sub

#End Region

#Region " Data Access & Factory Methods "

    Private Overloads Sub Child_Create()
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal CustomerId As Integer, ByVal ShowUnAllocated As Boolean, ByVal ShowAllocated As Boolean, ByVal AllocatedStartDate As Date, ByVal AllocatedEndDate As Date)

        Me.RaiseListChangedEvents = False

        Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cnn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getParentOffsetAllocationLines]"

                ' Both dates are sent whatever the two show flags hold; how the procedure combines
                ' flags and dates is decided on the database side.
                cmd.Parameters.AddWithValue("@CustomerId", CustomerId)
                cmd.Parameters.AddWithValue("@AllocatedStartDate", AllocatedStartDate)
                cmd.Parameters.AddWithValue("@AllocatedEndDate", AllocatedEndDate)
                cmd.Parameters.AddWithValue("@ShowUnAllocated", ShowUnAllocated)
                cmd.Parameters.AddWithValue("@ShowAllocated", ShowAllocated)

                ' Obtain DataReader for the list data
                Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        ' Lines from both stored-procedure fetches are built with the flags True,
                        ' False; the reader fetch passes False, False and the allocation fetch
                        ' False, True, so each source gets its own line setup.
                        Me.Add(CustomerOffsetAllocationLine.GetObject(edr, True, False))
                    Loop
                End Using
            End Using
        End Using

        Me.RaiseListChangedEvents = True

    End Sub

    Private Overloads Sub Child_Fetch(ByVal TransactionId As Integer)

        Me.RaiseListChangedEvents = False

        Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cnn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getChildOffsetAllocationLines]"

                cmd.Parameters.AddWithValue("@TransactionId", TransactionId)

                ' Obtain DataReader for the list data
                Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        Me.Add(CustomerOffsetAllocationLine.GetObject(edr, True, False))
                    Loop
                End Using
            End Using
        End Using

        Me.RaiseListChangedEvents = True

    End Sub

    ''' <summary>
    ''' Rows are added until Read returns False; a reader with no rows leaves the list empty.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
        Me.RaiseListChangedEvents = False
        While edr.Read
            Me.Add(CustomerOffsetAllocationLine.GetObject(edr, False, False))
        End While
        Me.RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub Child_Fetch(ByVal CustomerOffsetAllocationId As Integer, ByVal ParentTransactionId As Integer)
        Me.RaiseListChangedEvents = False

        Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cnn.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Table and column names are fixed literals formatted into the SQL, while both ids
                ' travel as parameters; rows come back in ascending line-id order, so the list
                ' keeps the order in which lines were stored.
                cmd.CommandText = String.Format("SELECT * FROM {0} 
                                        WHERE {1} = @CustomerOffsetAllocationId 
                                        AND [{2}]  = @ParentTransactionId 
                                        ORDER BY [{3}] ASC ",
                    "[dr].[CustomerOffsetAllocationLine]",
                    "CustomerOffsetAllocationId",
                    "ParentTransactionId",
                    "CustomerOffsetAllocationLineId")

                cmd.Parameters.AddWithValue("@CustomerOffsetAllocationId", CustomerOffsetAllocationId)
                cmd.Parameters.AddWithValue("@ParentTransactionId", ParentTransactionId)
                '' Obtain DataReader for the list data
                Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        Me.Add(CustomerOffsetAllocationLine.GetObject(edr, False, True))
                    Loop
                End Using
            End Using
        End Using

        Me.RaiseListChangedEvents = True
    End Sub

#End Region

#Region "ITransaction Implementation"
    Public ReadOnly Property RootParent As ICustomerOffsetAllocationTransaction Implements ICustomerOffsetAllocationTransactionLineList.RootParent
        Get
            ' A line parent hands the question to that line's RootParent, which climbs through
            ' nested lines until it reaches a list whose parent is not a line; that parent is then
            ' cast to the transaction interface, giving Nothing when there is no parent and an
            ' InvalidCastException when the parent does not implement it.
            If Not Me.Parent Is Nothing AndAlso TypeOf Me.Parent Is CustomerOffsetAllocationLine Then
                Return CType(Me.Parent, CustomerOffsetAllocationLine).RootParent
            Else
                Return CType(Me.Parent, ICustomerOffsetAllocationTransaction)
            End If
        End Get
    End Property

#End Region

End Class

End Namespace
