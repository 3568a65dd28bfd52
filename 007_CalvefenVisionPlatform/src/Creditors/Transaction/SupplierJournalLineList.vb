Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction
Imports Calvefen.Vision.Platform.Creditors.Transaction

Namespace Creditors.Transaction

    ''' <summary>
    ''' Child list of supplier journal lines. Its parent is an ISupplierJournalTransaction, reached
    ''' through RootParent.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SupplierJournalLineList

        Inherits CalvefenBusinessListBase(Of SupplierJournalLineList, SupplierJournalLine)
        Implements ISupplierJournalTransactionLineList

#Region "Collection Overrides"

        ''' <summary>
        ''' Removing a line moves every later line up one place. Each of those lines that is not
        ''' already dirty is marked dirty so it is saved again with its new position.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)

            ' Perform the default action
            MyBase.RemoveItem(index)

            ' Update the indexes from index to the end of the collection
            For currentIndex As Integer = index To Me.Count - 1
                If Not Me(currentIndex).IsDirty Then Me(currentIndex).MarkAsDirty()
            Next

        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, _
           ByVal item As SupplierJournalLine)

            ' Perform the default action
            MyBase.InsertItem(index, item)

            ' Update the indexes from index to the end of the collection
            If (Me.RaiseListChangedEvents) Then
                ' This marking only runs while list events are on. Child_Fetch turns them off, so
                ' lines loaded from the database stay clean.
                For currentIndex As Integer = index To Me.Count - 1
                    If Not Me(currentIndex).IsDirty Then Me(currentIndex).MarkAsDirty()
                Next
            End If


        End Sub

        ''' <summary>
        ''' Creates a line and fills its batch defaults from the last line of the root transaction.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object


            Dim result As SupplierJournalLine = SupplierJournalLine.NewObject()
            ' TryCast gives Nothing when the root has no lines or its last line is not a
            ' SupplierJournalLine. The new line then gets no copied values.
            Dim previousLine As SupplierJournalLine = Nothing

            ' Set result to previously added item in list
            previousLine = TryCast((Me.RootParent.Lines.LastOrDefault), SupplierJournalLine)

            ' Perform the default action
            Me.Add(result)

            ' Now perform any custom changed
            '  'Batch Line Item
            UpdateNewLineBatchValues(result, previousLine)

            ' Runs after the defaults are copied, so the validation rules see the copied values.
            result.RunLineValidationRefreshRules()

            Return result

        End Function

        ''' <summary>
        ''' An incremented reference overwrites the copied one. When the previous reference is
        ''' empty, the copied reference (if any) stays.
        ''' </summary>
        Private Sub UpdateNewLineBatchValues(ByVal NewLine As SupplierJournalLine, ByVal previousLine As SupplierJournalLine)

            ' DirectCast throws if the root parent is not a SupplierJournal.
            Dim TransactionBatch As SupplierJournal = DirectCast(Me.RootParent, SupplierJournal)

            If previousLine IsNot Nothing Then
                If TransactionBatch.CopyPreviousLinesDescription Then NewLine.Description = previousLine.Description
                If TransactionBatch.CopyPreviousLinesReference Then NewLine.Reference = previousLine.Reference
                If TransactionBatch.CopyPreviousLinesDate Then NewLine.TransactionDate = previousLine.TransactionDate
                If TransactionBatch.IncrementReference AndAlso Not String.IsNullOrEmpty(previousLine.Reference) Then
                    NewLine.Reference = IncrementReference(previousLine.Reference)
                End If
            End If

        End Sub

        Private Shared Function IncrementReference(Reference As String) As String
            Return Commands.CommonCommands.IncrementReferenceNumber(Reference)
        End Function

        ''' <summary>
        ''' Checks if the list contains any deleted items
        ''' </summary>
        ''' <returns>True if there are deleted items that are not new; False if there are nop deleted items</returns>
        ''' <remarks>When an item is added then removed, it doesn't raise need to be deleted from the data portal</remarks>
        Friend Function ContainsDeleted() As Boolean
            For Each deletedItem As SupplierJournalLine In DeletedList
                If Not deletedItem.IsNew Then Return True
            Next
            Return False
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Prevent Direct Creation
        End Sub

        Friend Shared Function NewList() As SupplierJournalLineList
            Return DataPortal.CreateChild(Of SupplierJournalLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As SupplierJournalLineList
            Return DataPortal.FetchChild(Of SupplierJournalLineList)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()

            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' List events stay off during the load so InsertItem does not mark fetched lines dirty.
        ''' Finally turns them back on even if reading fails.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            Me.RaiseListChangedEvents = False

            Try
                While edr.Read()
                    Me.Add(SupplierJournalLine.GetObject(edr))
                End While

            Finally
                Me.RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

#Region " Extensibility Methods "

        Public ReadOnly Property RootParent() As ISupplierJournalTransaction Implements ISupplierJournalTransactionLineList.RootParent
            Get
                ' CType throws if Parent is set but is not an ISupplierJournalTransaction.
                Return CType(Me.Parent, ISupplierJournalTransaction)
            End Get
        End Property

#End Region

    End Class

End Namespace
