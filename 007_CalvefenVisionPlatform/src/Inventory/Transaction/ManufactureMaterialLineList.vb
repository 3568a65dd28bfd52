' Holds the material lines of a manufacture transaction as a CSLA child list whose parent must
' implement IManufactureTransaction, which supplies the transaction type and the source lines.
' GenerateMaterials builds the materials from the parent's lines through
' ManufactureMaterialNodeEngine, Explode then replaces an assembly line in place with its nodes,
' and Aggregate merges duplicates. ClearMaterials and UpdateLineId keep materials tied to the
' parent's line ids. Most bulk operations save RaiseListChangedEvents, switch it off and restore
' it in a Finally, so bound listeners see no per-item events. ClearItems is blocked, so the list
' can only be emptied through these methods.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

    <Serializable()> _
    Public Class ManufactureMaterialLineList
        Inherits CalvefenBusinessListBase(Of ManufactureMaterialLineList, ManufactureMaterialLine)

#Region " Methods "

        ''' <summary>
        ''' Asks each line, in list order, to run its own CloneAsNew; the list object itself stays
        ''' the same.
        ''' </summary>
        Friend Sub CloneAsNew()
            For Each line As ManufactureMaterialLine In Me
                line.CloneAsNew()
            Next
        End Sub

        ''' <summary>
        ''' Blocks the public Clear path; ClearMaterials and GenerateMaterials call
        ''' MyBase.ClearItems directly to get round this override.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            Throw New NotSupportedException("Use IManufacture methods")
        End Sub

        Protected Overrides Function AddNewCore() As Object
            ' The new line takes the parent's transaction type, so this needs a parent
            ' implementing IManufactureTransaction; otherwise RootParent is Nothing.
            Dim newLine As ManufactureMaterialLine = ManufactureMaterialLine.NewObject(RootParent.TransactionType)
            Add(newLine)
            Return newLine
        End Function

        ''' <summary>
        ''' Appends one new line per node, in node order, with events off; the earlier flag comes
        ''' back even if NewObject throws.
        ''' </summary>
        Private Sub AddRange(value As List(Of ManufactureMaterialNode))
            Dim raiseListChanged As Boolean = RaiseListChangedEvents

            Try
                RaiseListChangedEvents = False
                For Each line As ManufactureMaterialNode In value
                    Me.Add(ManufactureMaterialLine.NewObject(line, RootParent.TransactionType))
                Next

            Finally
                RaiseListChangedEvents = raiseListChanged
            End Try
        End Sub

        Private Sub InsertRange(index As Int32, value As List(Of ManufactureMaterialNode))
            Dim raiseListChanged As Boolean = RaiseListChangedEvents

            Try
                RaiseListChangedEvents = False
                For Each line As ManufactureMaterialNode In value
                    ' Each node goes in after the one before it, so the nodes keep their order:
                    ' A, B, C inserted at 2 end as A, B, C at 2, 3, 4.
                    Me.Insert(index, ManufactureMaterialLine.NewObject(line, RootParent.TransactionType))
                    index += 1
                Next

            Finally
                RaiseListChangedEvents = raiseListChanged
            End Try
        End Sub

        ''' <summary>
        ''' Stop the list changed event bubbling if raise events is false.
        ''' </summary>
        Protected Overrides Sub OnListChanged(e As ComponentModel.ListChangedEventArgs)

            If Me.RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            ' The id copying runs whenever this override sees an added item, whatever the flag
            ' above. An item added at index 3 takes ManufactureTransactionLineId and
            ' AssemblyParentComponentId from index 2. Its AssemblyComponentId becomes that parent
            ' id, a dot and index 2's LineNo, so "5" and 2 give "5.2". An item at index 0 copies
            ' from index 1 instead, and a first item added to an empty list is left unchanged.
            If e.ListChangedType = ComponentModel.ListChangedType.ItemAdded Then
                Dim previousLine As ManufactureMaterialLine = Nothing
                If e.NewIndex >= 1 Then
                    previousLine = Me(e.NewIndex - 1)
                ElseIf e.NewIndex = 0 AndAlso Me.Count > 1 Then
                    previousLine = Me(e.NewIndex + 1)
                End If

                If previousLine IsNot Nothing Then
                    Dim newLine As ManufactureMaterialLine = Me(e.NewIndex)

                    newLine.ManufactureTransactionLineId = previousLine.ManufactureTransactionLineId
                    newLine.AssemblyParentComponentId = previousLine.AssemblyParentComponentId
                    newLine.AssemblyComponentId = String.Format("{0}.{1}", previousLine.AssemblyParentComponentId, previousLine.LineNo)
                End If
            End If

        End Sub

        ''' <summary>
        ''' TryCast gives Nothing when there is no parent or it is another type; callers use the
        ''' result without checking.
        ''' </summary>
        Friend Function RootParent() As IManufactureTransaction
            Return TryCast(Parent, IManufactureTransaction)
        End Function

        ''' <summary>
        ''' A lineId of 0 empties the whole list; any other value removes only the materials
        ''' belonging to that transaction line.
        ''' </summary>
        Friend Sub ClearMaterials(lineId As Integer)

            Dim raiseListChanged As Boolean = RaiseListChangedEvents
            Try
                RaiseListChangedEvents = False

                If lineId = 0 Then
                    MyBase.ClearItems()
                Else
                    ' The query is turned into a list before removal, so the collection is not
                    ' changed while it is being enumerated.
                    Call (From obj As ManufactureMaterialLine In Me
                     Where obj.ManufactureTransactionLineId = lineId).ToList.ForEach(
                        Sub(itm)
                            Remove(itm)
                        End Sub)
                End If

                ' Entries with a negative Id are dropped from DeletedList, so only removed lines
                ' with Id zero or above stay tracked as deleted.
                DeletedList.RemoveAll(Function(obj) obj.Id < 0)

            Finally
                RaiseListChangedEvents = raiseListChanged
            End Try

        End Sub

        ''' <summary>
        ''' Only assembly lines are exploded. The line is swapped, at its own position, for the
        ''' nodes ExplodeNode returns for its key, quantity, location and component id. A line not
        ''' in the list (IndexOf gives -1) leaves the list untouched.
        ''' </summary>
        Friend Sub Explode(line As ManufactureMaterialLine, ToLowest As Boolean, returnMode As Boolean)
            If line IsNot Nothing Then
                Dim raiseListChanged As Boolean = RaiseListChangedEvents
                Try
                    If Not line.IsAssembly Then
                        ' Exit Sub inside the Try still runs the Finally, so the flag is restored.
                        Exit Sub
                    End If

                    Dim index As Int32 = IndexOf(line)
                    If index >= 0 Then
                        RaiseListChangedEvents = False

                        RemoveAt(index)
                        InsertRange(index,
                                    ManufactureMaterialNodeEngine.ExplodeNode(line.NodeKey,
                                                                              line.AssemblyId,
                                                                              line.Quantity,
                                                                              line.ManufactureTransactionLineId,
                                                                              line.Location,
                                                                              line.AssemblyComponentId,
                                                                              ToLowest,
                                                                              returnMode))
                    End If
                Finally
                    RaiseListChangedEvents = raiseListChanged
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Merges lines that share product, location, unit of measure and transaction line id.
        ''' Three such lines with quantities 2, 3 and 5 become the first line with 10, and the other
        ''' two are removed.
        ''' </summary>
        Friend Sub Aggregate()
            Dim raiseListChanged As Boolean = RaiseListChangedEvents

            Try
                RaiseListChangedEvents = False

                'Cleanup duplicate materials grouping by material product, location and measure
                Dim lines As New List(Of ManufactureMaterialLine)
                ' GroupBy is materialised here, so the removals below do not disturb the groups
                ' being walked.
                Dim groupedLines As List(Of IGrouping(Of ProductLocationLineKey, ManufactureMaterialLine)) = Me.GroupBy(Function(obj) New ProductLocationLineKey(obj.Product,
                                                                                                                                                 obj.Location,
                                                                                                                                                 obj.UnitOfMeasure,
                                                                                                                                                 obj.ManufactureTransactionLineId)).ToList
                For Each key As IGrouping(Of ProductLocationLineKey, ManufactureMaterialLine) In groupedLines
                    Dim matLines As List(Of ManufactureMaterialLine) = key.ToList
                    Dim firstLine As ManufactureMaterialLine = key.ElementAtOrDefault(0)
                    For matIndex As Integer = 1 To (key.Count - 1)
                        With key.ElementAtOrDefault(0)
                            .Quantity += key.ElementAtOrDefault(matIndex).Quantity
                        End With
                        Me.Remove(key.ElementAtOrDefault(matIndex))
                    Next
                Next

                ' Every remaining line is revalidated, iterating over a snapshot of the list.
                Me.ToList.ForEach(Sub(obj) obj.CheckRules())

            Finally
                RaiseListChangedEvents = raiseListChanged
            End Try

        End Sub

        ''' <summary>
        ''' Rebuilds the materials from scratch: one MaterialTableParam per parent line, then the
        ''' engine's result is appended. Level is passed straight to the engine.
        ''' </summary>
        Friend Sub GenerateMaterials(Level As Int32, returnMode As Boolean)

            Dim raiseListChanged As Boolean = RaiseListChangedEvents

            Try
                RaiseListChangedEvents = False

                'Clear down the materials for the transaction
                MyBase.ClearItems()

                'Get each item
                Dim tableMeta As New List(Of ManufactureMaterialNodeEngine.MaterialTableParam)
                For Each line As IManufactureTransactionLine In RootParent.Lines.Cast(Of IManufactureTransactionLine)()
                    ' Return mode takes materials from the line's destination location; otherwise
                    ' it uses the source location.
                    tableMeta.Add(New ManufactureMaterialNodeEngine.MaterialTableParam(line.Id, line.LineNo, line.Assembly,
                                                                                       If(returnMode, line.DestinationLocation, line.SourceLocation), line.Quantity))
                Next

                AddRange(ManufactureMaterialNodeEngine.GenerateMaterials(tableMeta, Level, returnMode, Nothing))

            Finally
                ' Runs in the Finally, so whatever lines exist are revalidated even if generation
                ' throws.
                Me.ToList.ForEach(Sub(mat) mat.CheckRules(ValidationRuleState.PropertyHasChanged))
                RaiseListChangedEvents = raiseListChanged
            End Try

        End Sub

        ''' <summary>
        ''' Every material line whose ManufactureTransactionLineId equals oldId moves to newId.
        ''' Lines already holding newId are untouched and then share it with the moved ones.
        ''' </summary>
        Friend Sub UpdateLineId(oldId As Integer, newId As Int32)
            Dim raiseListChanged As Boolean = RaiseListChangedEvents

            RaiseListChangedEvents = False
            Try
                For Each line As ManufactureMaterialLine In Me
                    If line.ManufactureTransactionLineId = oldId Then
                        line.ManufactureTransactionLineId = newId
                    End If
                Next
            Finally
                RaiseListChangedEvents = raiseListChanged
            End Try
        End Sub

#End Region

#Region " Factory Methods "

        Friend Sub New()
            'Prevent Direct Creation
        End Sub

        ''' <summary>
        ''' DataPortal.FetchChild creates the list and calls Child_Fetch with the same reader and
        ''' transaction type.
        ''' </summary>
        Friend Shared Function GetList(edr As ExtendedSafeDataReader, parentType As TransactionType) As ManufactureMaterialLineList
            Return DataPortal.FetchChild(Of ManufactureMaterialLineList)(edr, parentType)
        End Function

        ''' <summary>
        ''' Reads every remaining row of the reader and adds one line per row, each built with the
        ''' parent's transaction type.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, parentType As TransactionType)
            RaiseListChangedEvents = False
            With edr
                While .Read
                    Dim line As ManufactureMaterialLine = ManufactureMaterialLine.GetObject(edr, parentType)
                    MyBase.Add(line)
                End While
            End With
            ' The flag is set to True rather than to its value before the load.
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
