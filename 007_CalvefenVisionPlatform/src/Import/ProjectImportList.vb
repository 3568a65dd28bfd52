Imports Calvefen.Vision.Platform.Core

Namespace Import

    ''' <summary>
    ''' Contains a list of <see cref="ProjectImport"></see>
    ''' objects.
    ''' </summary>
    <Serializable> _
    Public Partial Class ProjectImportList
        Inherits CalvefenBusinessListBase(Of ProjectImportList, ProjectImport)

        ''' <summary>
        ''' Flat list of projects with their parent links, used by the tree checks below.
        ''' </summary>
        Public _ProjectTree As New List(Of ProjectModifier)

#Region " Old Project Creation "

        Public Class ProjectModifier
            Public ProjectId As Integer
            Public ProjectParent As Integer
            Public IsActive As Boolean
            Public Code As String
            Public IsValid As Boolean = False
        End Class

        ''' <summary>
        ''' Walks up the parent chain and returns False when an id repeats. For example, 5 to 7 to 5
        ''' fails when it sees 7's parent 5. Every id reached must be in _ProjectTree.
        ''' </summary>
        Public Function ParentProjectValid(Id As Integer) As Boolean
            If Id <= 0 Then Return True
            Dim proj = _ProjectTree.FirstOrDefault(Function(c) c.ProjectId = Id)
            Dim tharray As New List(Of Integer)
            ' A parent of 0 ends the chain.
            While proj.ProjectParent <> 0
                tharray.Add(proj.ProjectId)
                If tharray.Contains(proj.ProjectParent) Then
                    Return False
                End If
                proj = _ProjectTree.FirstOrDefault(Function(c) c.ProjectId = proj.ProjectParent)
            End While
            Return True
        End Function

        ''' <summary>
        ''' Recurses through all descendants, so it should only run on a tree that has passed
        ''' ParentProjectValid. The project itself is not checked.
        ''' </summary>
        Public Function AllChildrenInactive(Id As Integer) As Boolean
            If _ProjectTree.Where(Function(c) c.IsActive = True AndAlso c.ProjectParent = Id).Count > 0 Then Return False
            For Each proj As ProjectModifier In _ProjectTree.Where(Function(c) c.ProjectParent = Id)
                If AllChildrenInactive(proj.ProjectId) = False Then Return False
            Next
            Return True
        End Function

#End Region

#Region " Overrides "

        ''' <summary>
        ''' OnListChanged event. Executes after the list has been changed
        ''' </summary>
        ''' <param name="e">ListChangedEventArgs object containing parameters</param>
        Protected Overrides Sub OnListChanged(ByVal e As System.ComponentModel.ListChangedEventArgs)
            If RaiseListChangedEvents Then
                MyBase.OnListChanged(e)
            End If
            ' Rules run even when list change events are turned off.
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                'Don't run rules on the first item added to the list
                'as this is an empty item.
                If e.NewIndex >= 1 Then
                    Me(e.NewIndex).CheckRules()
                End If
            Else 'We need to run a uniqueness check on each item in the list.
                ' Every other kind of change rechecks every item, so the cost grows with the list
                ' size.
                For Each item As ProjectImport In Me
                    item.CheckRules(Validation.ValidationRuleState.FetchAndUpdate)
                Next
            End If
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        '''     Constructor
        ''' </summary>
        Private Sub New()
            ' Must have parameterless constructor.
        End Sub

#End Region

    End Class

End Namespace
