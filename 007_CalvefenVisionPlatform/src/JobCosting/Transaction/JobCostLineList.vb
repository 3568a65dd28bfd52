Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Licensing

Namespace JobCosting.Transaction
''' <summary>
''' Represents a list of <see cref="JobCostLine"/> objects that are all part of a JobCost.
''' This class also handles the interaction between the individual lines. Meaning it
''' handles when a line is deleted or inserted, modified or added.
''' </summary>
<Serializable()> _
Public Class JobCostLineList
    Inherits CalvefenBusinessListBase(Of JobCostLineList, JobCostLine)
    Implements IJobTransactionLineList

#Region " Base Class Overrides "

    ''' <summary>
    ''' Adds some additional functionality with regards to removing a line. 
    ''' Redirect to the equivalent method in the Materials collection with respect to
    ''' dependent relationship associated with removing a line's materials.
    ''' </summary>
    ''' <param name="index">Index of line to be removed.</param>
    ''' <remarks>Note: It also marks the successor lines as dirty.</remarks>
    Protected Overrides Sub RemoveItem(index As Integer)
        ' The line must still be in the list here so its Id can be read, so the materials are
        ' cleared before the base removal.
        DirectCast(RootParent, IMaterials).Materials.ClearMaterials(Me(index).Id)

        MyBase.RemoveItem(index)

        '   Mark the lines as dirty from the index of the removed line
        For i = index To Count - 1
            ' Every line after the removed one moves down one index, so each is flagged for
            ' saving. Lines that are already dirty are left alone.
            If Me(i).IsDirty = False Then DirectCast(Me(i), ITransactionLine).MarkAsDirty()
        Next
    End Sub

    ''' <summary>
    ''' Adds some additional functionality with regards to inserting an item at a specific 
    ''' index within the list: the successor lines are marked as dirty.
    ''' </summary>
    ''' <param name="index">Index of line to be inserted at.</param>
    ''' <param name="item">Line we are inserting.</param>
    Protected Overrides Sub InsertItem(index As Integer, item As JobCostLine)
        MyBase.InsertItem(index, item)

        '   Mark the lines as dirty from the index of the inserted line
        If RaiseListChangedEvents Then
            ' This only runs while events are raised. During Child_Fetch events are off, so the
            ' loaded lines are not marked dirty.
            For i = index To Count - 1
                If Me(i).IsDirty = False Then DirectCast(Me(i), ITransactionLine).MarkAsDirty()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns an <see cref="IJobTransactionLine"/> which is always a two-stage process
    ''' of first calling a factory direct on the collection and then adding the object 
    ''' to the collection.
    ''' </summary>
    ''' <returns>New instance of <see cref="JobCostLine"/>.</returns>
    Protected Overrides Function AddNewCore() As Object
        '   When specifying a new item in the list, a sensible default should only
        '   be used. The default should be intelligent in that if the list contains
        '   a matching job line, that should be used. If the job is now empty, the 
        '   best default is the most widely used in the hopes to lessen users
        '   from switching between IC/LB repetitively. 

        If Count = 0 Then
            ' The licence checks are tried in a fixed order: inventory, then creditor. Labour is
            ' the fallback when neither is licensed.
            If LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                Return AddNew(JobLineType.IC)
            ElseIf LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                Return AddNew(JobLineType.CR)
            Else
                Return AddNew(JobLineType.LB)
            End If
        Else
            ' Count is above zero here, so Last always finds a line. A new line takes the same
            ' type as the last one.
            Return AddNew(Me.Last.AccountType)
        End If
    End Function

    ''' <summary>
    ''' Adds a new <see cref="IJobTransactionLine">JobLine</see> new child object.
    ''' </summary>
    ''' <param name="type">Type of JobLine to be used.</param>
    ''' <param name="runLineValidationRules">Indicates whether we run the validation rules once the
    ''' item is added or not. This is important when new lines are added programmatically and not
    ''' through the form, because the validation rules are quite stringent in determining what should
    ''' and should not be there. Note: To suppress running the refresh rules, the parameter MUST be
    ''' explicitly set to <c>False</c>.</param>
    Public Function AddNew(ByVal type As JobLineType, _
                           Optional ByVal runLineValidationRules As Boolean = True) As IJobTransactionLine Implements IJobTransactionLineList.AddNew
        Dim jobLine As JobCostLine = Nothing

        Select Case type
            Case JobLineType.GL
                ' On an empty list LastOrDefault gives Nothing, and that is what gets passed to
                ' the factory.
                jobLine = GLJobCostLine.GetObject(Me.LastOrDefault)

            Case JobLineType.LB
                jobLine = LBJobCostLine.GetObject(Me.LastOrDefault)

            Case JobLineType.IC
                jobLine = ICJobCostLine.GetObject(Me.LastOrDefault)

            Case JobLineType.CR
                jobLine = CRJobCostLine.GetObject(Me.LastOrDefault)

            Case JobLineType.CB
                jobLine = CBJobCostLine.GetObject(Me.LastOrDefault)

            Case Else
                '   This should not happen in theory, but we will default to a labour
                '   cost because that type is available to all clients.
                jobLine = LBJobCostLine.GetObject(Me.LastOrDefault)

        End Select

        '   Now add the line to the collection
        Me.Add(jobLine)

        '   When blank lines are added to the list manually (through the DataGridView)
        '   then the List Changed event needs to be raised, so that in turn, the
        '   bound DataGridView can be notified. This is handled via MyBase.Add. 
        If Not RaiseListChangedEvents Then OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.ItemAdded, Me.Count - 1))

        ' The rules run only after the line is in the list. Passing False lets lines added from
        ' code skip them.
        If runLineValidationRules Then jobLine.RunLineValidationRefreshRules()

        Return jobLine
    End Function

    ''' <summary>
    ''' Interrogates the ListChanged event that instigates when one of the properties in 
    ''' this collection changes. This behaviour is not normally run during <see cref="Create"/>,
    ''' <see cref="Fetch"/> or <see cref="Update"/> operations. This method can be extended
    ''' later to include here, any action that requires an event to fire when the class is 
    ''' changed.
    ''' </summary>
    ''' <param name="e">Describes information of the collection that's changed.</param>
    ''' <remarks>The lock is used to manage the states between when a collection is changed
    ''' and the databind event is set. If the RaiseListChangedEvents is true it will 
    ''' attempt to redraw the grid, thus potentially calling this method, however if this
    ''' is called twice, then a stack overflow will occur. Using this lock, we can control
    ''' the code in this method so that it is only called when it needs to be called, and
    ''' caters for when the RaiseListChangedEvents variable is set to false during processing.</remarks>
    Protected Overrides Sub onListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' The base class, and so any bound grid, is only told about a change while events are
        ' raised.
        If RaiseListChangedEvents Then MyBase.onListChanged(e)

        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso _
                e.PropertyDescriptor IsNot Nothing AndAlso _
                e.PropertyDescriptor.Name = "AccountType" Then

            ' The current flag is saved so that the Finally block puts it back even if building
            ' the replacement throws. Without that, events would stay suspended for the whole
            ' list.
            Dim evtRaised = RaiseListChangedEvents
            Try
                '   We need to temporarily suspend the event from being raised because 
                '   the RemoveAt function will be called which in turn calls the OnListChanged
                RaiseListChangedEvents = False

                ' The old line is kept before RemoveAt so its data can be handed to the
                ' replacement line of the new type.
                Dim oldLine As IJobTransactionLine = Me(e.NewIndex)
                Select Case Me(e.NewIndex).AccountType
                    Case JobLineType.GL
                        ' RemoveAt and then InsertItem at the same index keeps the line's
                        ' position. RemoveAt goes through RemoveItem, which clears the old line's
                        ' materials and marks the later lines dirty. A type that no case matches
                        ' leaves the line where it is.
                        Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, GLJobCostLine.GetObject(oldLine))

                    Case JobLineType.LB
                        Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, LBJobCostLine.GetObject(oldLine))

                    Case JobLineType.IC
                        Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, ICJobCostLine.GetObject(oldLine))

                    Case JobLineType.CR
                        Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, CRJobCostLine.GetObject(oldLine))

                    Case JobLineType.CB
                        Me.RemoveAt(e.NewIndex) : Me.InsertItem(e.NewIndex, CBJobCostLine.GetObject(oldLine))

                End Select
                ' The refresh rules run on whichever line now sits at this index, whether it was
                ' swapped or not.
                Me(e.NewIndex).RunLineValidationRefreshRules()
            Finally
                RaiseListChangedEvents = evtRaised
            End Try
        End If

        '   Added here so that we are able to keep a reference to all deleted lines
        '   so that the are removed when TransactionUpdate handler is called and the
        '   database is updated.
        If ContainsDeleted AndAlso e.ListChangedType = ComponentModel.ListChangedType.ItemDeleted Then
            DirectCast(DeletedList, List(Of JobCostLine)).ForEach(Sub(d)
                                                                      If TypeOf (d) Is ITrackingTransactionLine Then
                                                                          ' A tracking line with no Tracking object is skipped
                                                                          ' by the null-conditional call.
                                                                          DirectCast(d, ITrackingTransactionLine).Tracking?.MarkDeleted()
                                                                      End If
                                                                  End Sub)
        End If

    End Sub

    Friend Function ContainsDeleted() As Boolean
        ' This returns True when at least one deleted line was previously saved, and False for an empty deleted list.
        Return DeletedList.Any(Function(obj) Not obj.IsNew)
    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
    End Sub

    Friend Shared Function NewList() As JobCostLineList
        Return DataPortal.CreateChild(Of JobCostLineList)()
    End Function

    Friend Shared Function GetList(edr As ExtendedSafeDataReader) As JobCostLineList
        Return DataPortal.FetchChild(Of JobCostLineList)(edr)
    End Function

    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
        ' Events are off while loading, so the AccountType swap in onListChanged and the dirty
        ' marking in InsertItem do not fire for fetched rows.
        RaiseListChangedEvents = False

        While edr.Read
            ' A row whose JobLineTypeId matches no case is skipped without an error.
            Select Case edr.GetEnum(Of JobLineType)("JobLineTypeId")
                Case JobLineType.GL : Add(GLJobCostLine.GetObject(edr))
                Case JobLineType.IC : Add(ICJobCostLine.GetObject(edr))
                Case JobLineType.CR : Add(CRJobCostLine.GetObject(edr))
                Case JobLineType.CB : Add(CBJobCostLine.GetObject(edr))
                Case JobLineType.LB : Add(LBJobCostLine.GetObject(edr))
            End Select
        End While

        ' Events are always switched back on here, whatever they were before the fetch.
        RaiseListChangedEvents = True
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Reference to the parent object which CSLA deems as a strongly typed parent object. 
    ''' This is different to the <see cref="JobTransaction.SalesLines"> object property because 
    ''' it refers to the immediate parent not the root parent. These properties are redirected 
    ''' to <see cref="JobCostLine"> lines here.
    ''' </summary>
    Public ReadOnly Property RootParent() As IJobTransaction Implements IJobTransactionLineList.RootParent
        Get
            ' Parent must implement IJobTransaction, or this cast throws InvalidCastException.
            Return DirectCast(Parent, IJobTransaction)
        End Get
    End Property

#End Region

End Class
End Namespace
