Imports Calvefen.Vision.Platform.Import

Public Class ImportTests

    <Fact>
    Public Sub ProjectTreeRefusesAParentCycleAndSeesActiveProjectsBelowAnInactiveChild()
        Dim node = Function(id As Integer, parent As Integer, active As Boolean) New ProjectImportList.ProjectModifier With {.ProjectId = id, .ProjectParent = parent, .IsActive = active}
        Dim list = Csla.DataPortal.CreateChild(Of ProjectImportList)()
        ' Stored projects 1 > 2 > 3, the tree that a project import's fetch starts from.
        list._ProjectTree.AddRange({node(1, 0, True), node(2, 1, False), node(3, 2, True)})
        Assert.True(list.ParentProjectValid(3))
        Assert.False(list.AllChildrenInactive(1))
        Assert.True(list.AllChildrenInactive(3))

        ' An imported parent of 3 for project 1, as UpdateParentProject writes it, closes a cycle.
        list._ProjectTree(0).ProjectParent = 3
        Assert.False(list.ParentProjectValid(3))
    End Sub

    Private Class Row
        Public Property Note As String
        Public Property Taken As Date
    End Class

    <Fact>
    Public Sub ImportedValuesKeepTheCharacterBeforeALineFeedAndTheTimeOfDay()
        Dim note = PropertyColumnMapping.NewMapping(GetType(Row).GetProperty("Note"))
        Dim convert = GetType(ImportColumnMapping).GetMethod("ConvertValue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.Equal("ab" & Environment.NewLine & "cd", convert.Invoke(note, New Object() {GetType(String), "ab" & vbLf & "cd"}))

        Dim taken = PropertyColumnMapping.NewMapping(GetType(Row).GetProperty("Taken"))
        Assert.EndsWith(" 10:30:00'", taken.GetFormattedValue(New Row With {.Taken = #3/1/2024 10:30:00 AM#}))
    End Sub

    Private Class StoredOrNew
        Inherits Csla.BusinessBase(Of StoredOrNew)
        ' As an import row's fetch does: a code with no stored row is built as a new row.
        Private Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of StoredOrNew, String))
            If criteria.Value <> "4000" Then MarkNew()
        End Sub
    End Class

    <Fact>
    Public Sub AFetchThatBuildsANewRowLeavesItNewAndAStoredRowOldAndClean()
        Dim fetch = Function(code As String) Csla.DataPortal.Fetch(Of StoredOrNew)(New Csla.SingleCriteria(Of StoredOrNew, String)(code))
        Assert.True(fetch("9999").IsNew)
        Assert.False(fetch("4000").IsNew)
        Assert.False(fetch("4000").IsDirty)
    End Sub

End Class
