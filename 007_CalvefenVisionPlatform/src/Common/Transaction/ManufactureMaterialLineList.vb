' Holds the material lines of a manufacturing transaction as a CSLA child list, filled either from
' a data reader or through ManufactureMaterialNodeEngine. GenerateMaterials clears one transaction
' line's materials and totals what the rest of the list already uses per product and location. It
' then asks the engine for nodes and appends them. Explode swaps an assembly line for its
' components in place, and Aggregate merges duplicate lines. Each bulk operation turns off
' list-changed events and restores the earlier setting in a Finally block.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Common.Transaction
    <Serializable()> _
    Public Class ManufactureMaterialLineList
        Inherits CalvefenBusinessListBase(Of ManufactureMaterialLineList, ManufactureMaterialLine)


        ''' <summary>
        ''' Clearing, adding a blank item and removing a sort all throw here; ClearMaterials reaches
        ''' the base clearing logic through MyBase instead.
        ''' </summary>
        Protected Overrides Sub ClearItems()
            Throw New System.NotSupportedException("Not Supported")
        End Sub

        Protected Overrides Function AddNewCore() As Object
            Throw New System.NotSupportedException("Not Supported")
        End Function

        Protected Overrides Sub RemoveSortCore()
            Throw New System.NotSupportedException("Not Supported")
        End Sub


#Region "Add Remove Range"
        ''' <summary>
        ''' Each node becomes a new line stamped with the parent transaction type, appended at the
        ''' end while events are off.
        ''' </summary>
        Private Sub AddRange(ByVal value As List(Of ManufactureMaterialNode), ByVal parent As TransactionType)
            Dim oldRaiseListEventsSetting As Boolean = Me.RaiseListChangedEvents
            Try
                Me.RaiseListChangedEvents = False
                For Each itm In value
                    Add(ManufactureMaterialLine.NewObject(itm, parent))
                Next
            Finally
                Me.RaiseListChangedEvents = oldRaiseListEventsSetting
            End Try

        End Sub

        Private Sub InsertRange(ByVal index As Integer, ByVal value As List(Of ManufactureMaterialNode), ByVal parent As TransactionType)
            Dim oldRaiseListEventsSetting As Boolean = Me.RaiseListChangedEvents


            Try
                Me.RaiseListChangedEvents = False
                For Each itm In value
                    ' Each item goes in after the one before it, so the nodes keep their order.
                    Insert(index, ManufactureMaterialLine.NewObject(itm, parent))
                    index += 1
                Next
            Finally
                Me.RaiseListChangedEvents = oldRaiseListEventsSetting
            End Try
        End Sub

#End Region


#Region "Operations"
        ''' <summary>
        ''' We need to overwrite the OnListChanged and check.
        ''' if new item only then we need to grab the default from the
        ''' previous item and set its line id to the newly inserted item
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            ' Only the base notification depends on the events setting; the id copying below runs
            ' for every ItemAdded event this method receives.
            If Me.RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If

            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                Dim prev As ManufactureMaterialLine = Nothing
                ' Example: an item added at index 3 copies its ids from item 2; an item added at
                ' index 0 copies from item 1, the former first item; a lone item at index 0 keeps
                ' its own ids.
                If e.NewIndex >= 1 Then ' its after the first
                    prev = Me.Item(e.NewIndex - 1)
                ElseIf e.NewIndex = 0 AndAlso Me.Count > 1 Then
                    prev = Me.Item(e.NewIndex + 1)
                End If

                If Not prev Is Nothing Then ' do set common ids
                    Me.Item(e.NewIndex).TransactionLineId = prev.TransactionLineId
                    Me.Item(e.NewIndex).AssemblyParentComponentId = prev.AssemblyParentComponentId
                    ' The component id joins the neighbour's parent component id and its LineNo
                    ' with a dot, so parent "5" and LineNo 2 give "5.2".
                    Me.Item(e.NewIndex).AssemblyComponentId = String.Format("{0}.{1}", prev.AssemblyParentComponentId, prev.LineNo)
                End If
            End If

        End Sub

        Friend Function RootParent() As IMaterials
            ' Returns Nothing when the parent does not implement IMaterials.
            Return TryCast(Me.Parent, IMaterials)
        End Function

        Friend Overloads Sub ClearMaterials(ByVal lineId As Integer)
            Dim oldRaiseListEventsSetting As Boolean = Me.RaiseListChangedEvents
            Try
                Me.RaiseListChangedEvents = False


                ' A lineId of 0 empties the whole list; any other value removes only the lines
                ' tied to that transaction line.
                If lineId = 0 Then
                    MyBase.ClearItems()
                Else
                    ' ToList takes a snapshot so that removing items does not alter the sequence
                    ' being enumerated.
                    Me.Where(Function(obj) obj.TransactionLineId = lineId).ToList.ForEach(Sub(itm) Me.Remove(itm))
                End If

                ' Removed lines that were never saved are dropped from DeletedList, leaving only
                ' lines that had been saved before.
                Me.DeletedList.RemoveAll(Function(obj) obj.IsNew)
            Finally
                Me.RaiseListChangedEvents = oldRaiseListEventsSetting
            End Try
        End Sub

        ''' <summary>
        ''' Receives the materials and explodes it partially in the list
        ''' </summary>
        ''' <param name="line"></param>
        ''' <remarks></remarks>
        Friend Sub Explode(ByVal line As ManufactureMaterialLine, ByVal ToLowest As Boolean, ByVal returnMode As Boolean)
            If line Is Nothing Then Exit Sub ' placed an safe exit
            ' The setting is captured before the early exits, and the Finally restores it even
            ' when the method leaves before changing it.
            Dim oldRaiseListEventsSetting As Boolean = Me.RaiseListChangedEvents
            Try

                If Not line.IsAssembly Then Exit Sub
                Dim idx As Integer = Me.IndexOf(line)
                If idx < 0 Then Exit Sub
                Me.RaiseListChangedEvents = False
                Me.RemoveAt(idx)

                ' The assembly line is removed and its components go in at its old index, in the
                ' order of the list returned. A non-assembly line, or one not in this list, is left
                ' unchanged.
                InsertRange(idx, ManufactureMaterialNodeEngine.ExplodeNode(line.NodeKey, line.AssemblyId, line.Quantity, line.TransactionLineId, line.Location, line.AssemblyComponentId, ToLowest, returnMode), DirectCast(line, ITrackingTransactionLine).TransactionType)

            Finally
                Me.RaiseListChangedEvents = oldRaiseListEventsSetting
            End Try
        End Sub

        ''' <summary>
        ''' This should check for aggregation after adding the materials.... in mass..
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Aggregate(ByVal line As IMaterialsLine)
            Dim oldRaiseListEventsSetting As Boolean = Me.RaiseListChangedEvents
            Try
                Me.RaiseListChangedEvents = False

                Dim deleteList As New List(Of ManufactureMaterialLine)
                ' Only lines belonging to the given transaction line are merged, grouped by
                ' product, location, unit of measure and transaction line id.
                Dim list = Me.Where(Function(obj) obj.TransactionLineId = line.Id).ToList
                Dim groups = list.GroupBy(Function(obj) New ProductLocationLineKey(obj.Product, obj.Location, obj.UnitOfMeasure, obj.TransactionLineId)).ToList
                For Each group In groups
                    Dim line1 = group.ToList
                    Dim lineitm = group.ElementAtOrDefault(0)
                    ' The second and later members of a group add their quantity to the first
                    ' member and are removed. For example, three matching lines of 2, 3 and 5
                    ' become one line of 10.
                    For idx As Integer = 1 To group.Count - 1
                        group.ElementAtOrDefault(0).Quantity += group.ElementAtOrDefault(idx).Quantity
                        Me.Remove(group.ElementAtOrDefault(idx))
                    Next
                Next
                ' Rules are rechecked on every line in the list, not only the merged ones.
                Me.ToList.ForEach(Sub(obj) obj.CheckRules())
            Finally
                Me.RaiseListChangedEvents = oldRaiseListEventsSetting
            End Try
        End Sub

        Friend Sub GenerateMaterials(ByVal line As IMaterialsLine, ByVal Level As Integer, ByVal returnMode As Boolean, ByVal quantity As Decimal)
            Dim oldRaiseListEventsSetting As Boolean = Me.RaiseListChangedEvents
            Try
                Me.RaiseListChangedEvents = False
                ' Clearing comes before the usage table is built at the AddRange call, so the
                ' table counts only the materials of other transaction lines.
                ClearMaterials(line.Id)
                Dim params As New List(Of ManufactureMaterialNodeEngine.MaterialTableParam)
                ' The engine receives a single parameter row for this line, carrying the quantity
                ' passed in rather than a quantity read from the line.
                params.Add(New ManufactureMaterialNodeEngine.MaterialTableParam(line.Id, line.LineNo, _
                                                          line.Assembly, line.Location, quantity))
                AddRange(ManufactureMaterialNodeEngine.GenerateMaterials(params, Level, returnMode, _
                                                                         Me.GetProductLocationUsed()), line.ParentTransactionType)

            Finally
                ' Running in Finally means the rules are checked with OnFetch state even when
                ' generation throws.
                Me.ToList.ForEach(Sub(mat) mat.CheckRules(ValidationRuleState.OnFetch))
                Me.RaiseListChangedEvents = oldRaiseListEventsSetting
            End Try
        End Sub

        ''' <summary>
        ''' This function is required to fetch all the materials entered in the line in the Product Location table paramater
        ''' </summary>
        ''' <returns></returns> 
        Private Function GetProductLocationUsed() As Hashtable
            ' Maps each product-location key to its total stock-unit quantity across all lines.
            Dim table As New Hashtable

            For Each line As ManufactureMaterialLine In Me
                Dim prodloc As New ProductLocationKey(line.Product, line.Location)
                ' Each line is rounded to four places, away from zero, before it is summed.
                ' Quantity 3 with factor 0.33335 gives 1.00005, which rounds to 1.0001, and a
                ' second line of 2 at factor 1 brings the key's total to 3.0001.
                Dim qty As Decimal = Decimal.Round(line.Quantity() * line.UnitOfMeasureFactor, _
                                                   4, MidpointRounding.AwayFromZero)
                If table.ContainsKey(prodloc) Then
                    table(prodloc) = CDec(table(prodloc)) + qty
                Else
                    table.Add(prodloc, qty)
                End If
            Next
            Return table
        End Function


        ''' <summary>
        ''' Lines tied to oldId are moved to newId, and all other lines are left unchanged.
        ''' </summary>
        Friend Sub UpdateLineId(ByVal oldId As Integer, ByVal newId As Integer)
            For idx As Integer = 0 To Me.Count - 1
                Dim line As ManufactureMaterialLine = Me.Item(idx)
                If line.TransactionLineId = oldId Then
                    line.TransactionLineId = newId
                End If
            Next

        End Sub

        Friend Sub CloneAsNew()
            ' Pending deletions are discarded first, then each remaining line converts itself
            ' through its own CloneAsNew.
            Me.DeletedList.Clear()
            For Each m In Me
                m.CloneAsNew()
            Next
        End Sub
#End Region

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader, _
                            ByVal parentType As TransactionType) As ManufactureMaterialLineList

            ' DataPortal.FetchChild builds the list and passes the same reader and parent type on
            ' to Child_Fetch.
            Return DataPortal.FetchChild(Of ManufactureMaterialLineList)(edr, parentType)
        End Function
        Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, _
                                        ByVal parentType As TransactionType)
            ' Reads one line per row until the reader is exhausted. Events are then switched on
            ' regardless of their earlier setting.
            Me.RaiseListChangedEvents = False
            With edr
                While .Read
                    Dim itm As ManufactureMaterialLine = ManufactureMaterialLine.GetObject(edr, parentType)
                    Me.Add(itm)
                End While
            End With
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Being Friend, the constructor keeps creation within this assembly, where GetList and the
        ''' data portal build instances.
        ''' </summary>
        Friend Sub New()

        End Sub

    End Class
End Namespace
