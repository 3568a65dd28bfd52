' Indexes the items of a bound list by a string key to find items that share a key with another
' item or with a row already stored in the database. It follows the list's change events and keeps
' two maps: one from each item to the key it was filed under, and one from each key to its group
' of items. A Nothing entry in a group stands for a database match, so any group of two or more
' means duplicates. Whenever an item's duplicate status may have flipped, the supplied rule
' callback is run on it.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Csla
Namespace Validation

    Public Class NoDuplicateItems(Of K, V As Core.CalvefenGeneralBusinessBase(Of V))
        Private TableName As String,
               FieldName As String,
               IdentifierName As String,
               getpk As GetId,
               getter As GetKey,
               runRules As CheckRules,
               list As BindingList(Of V)

        ''' <summary>
        ''' Ids of saved items in the list, passed to every database duplicate check.
        ''' </summary>
        Private pks As New List(Of Integer)

        ''' <summary>
        ''' currentKey keeps the filed key because, by the time an item must leave its old group,
        ''' getter may already return a new one.
        ''' </summary>
        Private currentKey As New Dictionary(Of V, String),
                values As New Dictionary(Of String, List(Of V))

        Public Delegate Function GetId(value As V) As Integer
        Public Delegate Function GetKey(value As V) As String
        Public Delegate Sub CheckRules(value As V)

        ''' <summary>
        ''' Only subscribes to the list, so nothing is indexed until a Reset or add event arrives. A
        ''' Nothing TableName turns off all database checks.
        ''' </summary>
        Public Sub New(list As BindingList(Of V), TableName As String, IdentifierName As String, getpk As GetId, FieldName As String, getter As GetKey, runRules As CheckRules)
            Me.TableName = TableName
            Me.FieldName = FieldName
            Me.IdentifierName = IdentifierName
            Me.getpk = getpk
            Me.getter = getter
            Me.runRules = runRules
            Me.list = list
            AddHandler list.ListChanged, AddressOf ListChanged
        End Sub

        ''' <summary>
        ''' Rechecks a member whose status changed because of another item, and resets its row only
        ''' while the list raises events. Nothing placeholders are skipped.
        ''' </summary>
        Private Sub checkOther(other As V)
            If other Is Nothing Then Return

            runRules(other)
            If list.RaiseListChangedEvents Then
                list.ResetItem(list.IndexOf(other))
            End If
        End Sub

        Private Sub delItem(item As V)
            If Not currentKey.ContainsKey(item) Then Return

            Dim key = currentKey(item)
            currentKey.Remove(item)
            Dim idx = values(key)

            idx.Remove(item)
            ' Example: group [A, B] loses B and leaves [A], so A is rechecked as no longer a
            ' duplicate.
            If idx.Count = 1 Then
                checkOther(idx(0))
            ElseIf idx.Count = 0 Then
                values.Remove(key)
            End If

        End Sub

        Private Sub insItem(item As V, checkDb As Boolean)

            Dim key = getter(item)
            If key Is Nothing Then Return
            Dim idx As List(Of V)
            If values.ContainsKey(key) Then
                idx = values(key)
                If idx.Contains(item) Then Return
            Else
                idx = New List(Of V)
                values.Add(key, idx)
                ' The database is queried only for a key seen for the first time. A match adds a
                ' placeholder first, which makes this item the group's second entry.
                If checkDb AndAlso Not TableName Is Nothing Then
                    Dim dec As New CommonRules.DuplicateExistsCommand(TableName, FieldName, New String() {key}, IdentifierName, pks.ToArray(), Nothing)
                    dec = DataPortal.Execute(dec)
                    If dec.Exists Then idx.Add(Nothing)
                End If
            End If

            currentKey.Add(item, key)
            idx.Add(item)

            ' Exactly two means the first member has just become a duplicate; with three or more
            ' it already was one.
            If idx.Count = 2 Then
                checkOther(idx(0))
            End If
        End Sub

        Private Sub RemoveItem(item As V)
            If Not item.IsNew Then
                pks.Remove(getpk(item))
            End If
            delItem(item)
            runRules(item)
        End Sub

        ''' <summary>
        ''' Rebuilds everything with no per-key queries, then checks all keys against the database
        ''' in one batched command.
        ''' </summary>
        Public Sub ResetAll()
            values.Clear()
            currentKey.Clear()
            pks.Clear()
            If Not TableName Is Nothing Then
                For Each x In list
                    If Not x.IsNew Then
                        pks.Add(getpk(x))
                    End If
                Next
            End If
            For Each x In list
                insItem(x, False)
                runRules(x)
            Next

            If TableName Is Nothing Then Return

            'only execute db check if we need to
            Dim keys = values.Keys
            If keys.Count > 0 Then
                Dim cmd As New CommonRules.DuplicateExistsCommand(TableName, FieldName, keys.ToArray(), IdentifierName, pks.ToArray(), Nothing)

                cmd = DataPortal.Execute(cmd)

                ' Each found key gets a placeholder. Example: group [A] becomes [A, Nothing], so A
                ' is rechecked as a duplicate.
                For Each s In cmd.Found
                    Dim l As List(Of V) = Nothing
                    If Not values.TryGetValue(s, l) Then
                        l = New List(Of V)
                        values.Add(s, l)
                    End If
                    l.Add(Nothing)
                    If l.Count = 2 Then checkOther(l(0))
                Next s
            End If

        End Sub

        Private Sub AddItem(item As V)
            If Not item.IsNew Then
                pks.Add(getpk(item))
            End If
            insItem(item, True)
            runRules(item)
        End Sub

        ''' <summary>
        ''' Rules rerun only if the duplicate status flipped. Example: moving A out of [A, B] to an
        ''' unused key gives wasDup True and a new count of 1, so rules run.
        ''' </summary>
        Private Sub ItemChanged(item As V)
            Dim wasDup = False
            Dim newKey = getter(item)
            If currentKey.ContainsKey(item) Then
                Dim key = currentKey(item)
                If key.Equals(newKey) Then Return
                wasDup = values(key).Count > 1
                delItem(item)
            End If

            insItem(item, True)

            If (wasDup <> (newKey IsNot Nothing AndAlso values(newKey).Count > 1)) Then
                runRules(item)
            End If

        End Sub

        ''' <summary>
        ''' Refiles the item first if its key changed without being handled; untracked items give
        ''' False.
        ''' </summary>
        Public Function IsDuplicate(item As V) As Boolean
            If Not currentKey.ContainsKey(item) Then
                Return False
            End If
            Dim key = currentKey(item), newKey = getter(item)
            If Not key.Equals(newKey) Then
                delItem(item)
                insItem(item, True)
            End If
            Return newKey IsNot Nothing AndAlso values(newKey).Count > 1
        End Function

        Private Sub ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
            Select Case e.ListChangedType
                Case ComponentModel.ListChangedType.Reset
                    ResetAll()
                Case ComponentModel.ListChangedType.ItemAdded
                    AddItem(list(e.NewIndex))
                Case ComponentModel.ListChangedType.ItemDeleted
                    ' The deleted item can no longer be read at e.NewIndex, so tracked items
                    ' missing from the list are searched for instead. ToList is needed because
                    ' RemoveItem edits currentKey.
                    For Each gone In currentKey.Keys.Where(Function(x) Not list.Contains(x)).ToList()
                        RemoveItem(gone)
                    Next
                Case ComponentModel.ListChangedType.ItemChanged
                    ItemChanged(list(e.NewIndex))
            End Select

        End Sub

    End Class

End Namespace
