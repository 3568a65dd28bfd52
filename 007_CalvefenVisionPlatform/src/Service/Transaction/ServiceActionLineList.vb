' Holds the lines of a service action as a CSLA child list and builds each line as one of five
' line classes chosen by its ServiceLineType, both when loading rows and when adding new lines.
' When a line's LineType property changes, the list swaps that line in place for an object of the
' matching class built from the old one. Removals, and inserts made while list-changed events are
' raised, mark every line from the affected index onward as dirty because their positions shift.
' Removing a line also clears its materials on a parent that exposes IMaterials.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Service.Transaction
    ''' <summary>
    ''' Service Action Line List
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceActionLineList
        Inherits CalvefenBusinessListBase(Of ServiceActionLineList, ServiceActionLine)


        ''' <summary>
        ''' Gives Nothing when the parent is absent or is not a ServiceAction.
        ''' </summary>
        Public ReadOnly Property RootParent() As ServiceAction
            Get
                Return TryCast(Parent, ServiceAction)
            End Get
        End Property


        Protected Overrides Sub RemoveItem(ByVal index As Integer)

            ' A Nothing root parent converts to Nothing, so the materials step below is skipped.
            Dim materialsParent As Common.Transaction.IMaterials = CType(Me.RootParent, Common.Transaction.IMaterials)

            If materialsParent IsNot Nothing Then
                ' Runs before the base removal because afterwards the index points at the next
                ' line.
                materialsParent.Materials.ClearMaterials(Me(index).Id)
            End If

            MyBase.RemoveItem(index)

            'Dirty down dragging as lines are re-allocated
            For i As Integer = index To Count - 1
                If Not Me(i).IsDirty Then
                    Me(i).MarkAsDirty()
                End If
            Next
        End Sub


        Protected Overrides Sub InsertItem(index As Integer, item As ServiceActionLine)
            MyBase.InsertItem(index, item)
            'Dirty down dragging as lines are re-allocated
            If RaiseListChangedEvents Then
                For i As Integer = index To Count - 1
                    If Not Me(i).IsDirty Then
                        Me(i).MarkAsDirty()
                    End If
                Next
            End If
        End Sub


        Protected Overrides Function AddNewCore() As Object
            ' An empty list starts with a labour-type line; otherwise the new line copies the last
            ' line's type.
            If Count = 0 Then
                Return AddNew(ServiceLineType.LB)
            Else
                Return AddNew(Me.Last.LineType)
            End If
        End Function


        <Obsolete("Use altentative AddNew method that accepts parameter")>
        Public Shadows Function AddNew() As IServiceActionLine
            ' The base call goes through AddNewCore, which picks the line type.
            Return MyBase.AddNew()
        End Function

        Public Shadows Function AddNew(type As ServiceLineType) As IServiceActionLine

            Dim child As ServiceActionLine

            ' Each class builds its line from the current last line, or from Nothing when the list
            ' is empty; any type not listed falls to LB.
            Select Case type
                Case ServiceLineType.IC
                    child = ICServiceActionLine.GetObject(Me.LastOrDefault())
                Case ServiceLineType.PI
                    child = PIServiceActionLine.GetObject(Me.LastOrDefault())
                Case ServiceLineType.GL
                    child = GLServiceActionLine.GetObject(Me.LastOrDefault())
                Case ServiceLineType.MR
                    child = MRServiceTaskLine.GetObject(Me.LastOrDefault())
                Case Else
                    child = LBServiceActionLine.GetObject(Me.LastOrDefault())
            End Select

            Add(child)

            If Not RaiseListChangedEvents Then
                ' Count - 1 is the index where Add placed the child.
                OnListChanged(New ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, Count - 1))
            End If

            ' Runs after Add so the child's rules see it as a member of the list.
            child.RunLineValidationRefreshRules()

            Return child
        End Function


        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
            ' Outside listeners are only notified while events are on; the line-type and deletion
            ' handling below still runs either way.
            If RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            'Handle line type change - Get rid of and re-create line manually
            If e.ListChangedType = ComponentModel.ListChangedType.ItemChanged AndAlso
               e.PropertyDescriptor IsNot Nothing AndAlso
               e.PropertyDescriptor.Name = "LineType" Then

                With Me
                    ' Restored in Finally so a failed swap cannot leave events switched off.
                    Dim holdRaiseEvents As Boolean = .RaiseListChangedEvents

                    Try
                        .RaiseListChangedEvents = False

                        ' The old object is kept so its data can seed the replacement; it still
                        ' reports the newly set LineType, which picks the class.
                        Dim revertLine As ServiceActionLine = .Item(e.NewIndex)

                        Select Case .Item(e.NewIndex).LineType
                            Case ServiceLineType.IC
                                ' RemoveAt still goes through RemoveItem, which clears the old
                                ' line's materials and dirties the lines from this index on.
                                .RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, ICServiceActionLine.GetObject(revertLine))
                            Case ServiceLineType.LB
                                .RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, LBServiceActionLine.GetObject(revertLine))
                            Case ServiceLineType.PI
                                .RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, PIServiceActionLine.GetObject(revertLine))
                            Case ServiceLineType.GL
                                .RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, GLServiceActionLine.GetObject(revertLine))
                            Case ServiceLineType.MR
                                .RemoveAt(e.NewIndex)
                                InsertItem(e.NewIndex, MRServiceTaskLine.GetObject(revertLine))
                        End Select

                        ' Runs for whatever now sits at the index, including an unreplaced line
                        ' whose type matched no case.
                        .Item(e.NewIndex).RunLineValidationRefreshRules()
                    Finally
                        .RaiseListChangedEvents = holdRaiseEvents
                    End Try
                End With


            End If


            ' Once any already-saved line is in the deleted list, each deleted line that carries
            ' tracking, new or not, has that tracking marked deleted.
            If Me.ContainsDeleted AndAlso e.ListChangedType = ComponentModel.ListChangedType.ItemDeleted Then
                DeletedList.ForEach(Sub(d)
                                        If TypeOf d Is ITrackingTransactionLine Then
                                            CType(d, ITrackingTransactionLine).Tracking?.MarkDeleted()
                                        End If
                                    End Sub)
            End If
        End Sub


        Friend Function ContainsDeleted() As Boolean
            ' Lines that were never saved do not count, so a list holding only discarded new lines
            ' returns False.
            Return Me.DeletedList.Any(Function(obj) Not obj.IsNew)
        End Function


        ''' <summary>
        ''' Private so instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NewList() As ServiceActionLineList
            Return DataPortal.CreateChild(Of ServiceActionLineList)()
        End Function

        Friend Shared Function GetList(edr As ExtendedSafeDataReader, isProcessed As Boolean) As ServiceActionLineList
            ' isProcessed reaches Child_Fetch as IsPosted and is handed to every line it builds.
            Return DataPortal.FetchChild(Of ServiceActionLineList)(edr, isProcessed)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, IsPosted As Boolean)
            ' Events stay off while rows load; a row whose type id matches no case is skipped.
            Me.RaiseListChangedEvents = False
            With edr
                While .Read
                    Select Case edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId")
                        Case ServiceLineType.IC
                            Me.Add(ICServiceActionLine.GetObject(edr, IsPosted))
                        Case ServiceLineType.PI
                            Me.Add(PIServiceActionLine.GetObject(edr, IsPosted))
                        Case ServiceLineType.LB
                            Me.Add(LBServiceActionLine.GetObject(edr, IsPosted))
                        Case ServiceLineType.GL
                            Me.Add(GLServiceActionLine.GetObject(edr, IsPosted))
                        Case ServiceLineType.MR
                            Me.Add(MRServiceTaskLine.GetObject(edr, IsPosted))
                    End Select
                End While
            End With
            ' Set to True rather than to its earlier value.
            Me.RaiseListChangedEvents = True
        End Sub


    End Class
End Namespace
