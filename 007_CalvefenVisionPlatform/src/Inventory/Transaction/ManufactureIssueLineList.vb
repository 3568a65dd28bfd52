' Holds the editable lines of a manufacture issue transaction and keeps them in step with the root
' parent's materials. Removing a line clears its materials on the root. Inserting or removing a
' line marks every clean line dirty so that extended quantities are recalculated. A new line takes
' its SourceOrderId from a neighbouring line.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory.Transaction

    <Serializable()>
    Public Class ManufactureIssueLineList
        Inherits CalvefenBusinessListBase(Of ManufactureIssueLineList, ManufactureIssueLine)
        Implements IManufactureTransactionLineList

#Region "Synchronization"

        Protected Overrides Sub RemoveItem(index As Integer)
            ' Runs before the base removal, while Me(index) is still the outgoing line; the
            ' null-conditional skips it when there is no parent.
            RootParent?.Materials _
                .ClearMaterials(Me(index).Id)

            MyBase.RemoveItem(index)

            ' mark all items as dirty to recalculate ExtendedQty values
            Enumerable.ToList(Me) _
                .ForEach(Sub(obj)
                             ' Lines that are already dirty are left alone.
                             If Not obj.IsDirty Then
                                 obj.MarkAsDirty()
                             End If
                         End Sub)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As ManufactureIssueLine)
            MyBase.InsertItem(index, item)

            ' Skipped while events are suppressed, as in Child_Fetch, so freshly loaded lines stay
            ' clean.
            If RaiseListChangedEvents Then
                ' mark all items as dirty to reset TotalExtendedQty values
                Enumerable.ToList(Me) _
                    .ForEach(Sub(obj)
                                 If Not obj.IsDirty Then
                                     obj.MarkAsDirty()
                                 End If
                             End Sub)
            End If
        End Sub

#End Region

#Region "Factory Methods"

        Protected Overrides Function AddNewCore() As Object
            ' Binding-driven adds are refused once the root holds any materials. Unlike
            ' RemoveItem, this assumes a parent exists.
            If RootParent.Materials.Any Then
                Throw New NotSupportedException("Unable to add lines when materials already exist")
            End If

            Dim line = ManufactureIssueLine.NewObject()
            Add(line)

            Return line
        End Function

        Friend Function ContainsDeleted() As Boolean
            ' Only removed lines that had already been persisted count; a new line that is removed
            ' again does not.
            Return DeletedList _
                .Any(Function(obj) Not obj.IsNew)
        End Function

        Public Function AddNew() As IManufactureTransactionLine _
            Implements IManufactureTransactionLineList.AddNew

            Dim line = ManufactureIssueLine.NewObject
            Add(line)
            ' With events off, ItemAdded is raised by hand so the OnListChanged override still
            ' copies SourceOrderId to the new line.
            If Not RaiseListChangedEvents Then
                OnListChanged(New ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, Count - 1))
            End If

            line.RunLineValidationRefreshRules()

            Return line
        End Function

        Protected Overrides Sub OnListChanged(e As ComponentModel.ListChangedEventArgs)
            ' Listeners are notified only when events are on, but the SourceOrderId copy below
            ' always runs.
            If RaiseListChangedEvents Then MyBase.OnListChanged(e)

            If e.ListChangedType = ComponentModel.ListChangedType.ItemAdded Then
                ' Adding at index 3 copies from index 2. Inserting at index 0 copies from index 1.
                ' A lone line keeps its own value.
                If e.NewIndex >= 1 Then
                    Me(e.NewIndex).SourceOrderId = Me(e.NewIndex - 1).SourceOrderId
                ElseIf e.NewIndex = 0 AndAlso Count > 1 Then
                    Me(e.NewIndex).SourceOrderId = Me(e.NewIndex + 1).SourceOrderId
                End If
            End If
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come only from NewList or GetList through the data portal.
        ''' </summary>
        Private Sub New()
            ' restrict construction of primary and child
        End Sub

        Friend Shared Function NewList() As ManufactureIssueLineList
            Return DataPortal.CreateChild(Of ManufactureIssueLineList)()
        End Function

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As ManufactureIssueLineList
            Return DataPortal.FetchChild(Of ManufactureIssueLineList)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' Events are restored at the end of the method.
            RaiseListChangedEvents = False

            With edr
                Do While .Read
                    Add(ManufactureIssueLine.GetObject(edr))
                Loop
            End With

            RaiseListChangedEvents = True
        End Sub

#End Region

        Public ReadOnly Property RootParent As IManufactureTransaction _
            Implements IManufactureTransactionLineList.RootParent
            Get
                ' Returns Nothing without a parent; a parent of any other type throws.
                Return DirectCast(MyBase.Parent, IManufactureTransaction)
            End Get
        End Property


    End Class

End Namespace
