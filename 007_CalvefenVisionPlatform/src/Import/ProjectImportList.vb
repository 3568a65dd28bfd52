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
            Dim visitedIds As New List(Of Integer)
            ' A parent of 0 ends the chain.
            While proj.ProjectParent <> 0
                visitedIds.Add(proj.ProjectId)
                If visitedIds.Contains(proj.ProjectParent) Then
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

#Region " Data Access "

        ''' <summary>
        ''' Builds one ProjectImport per file row that has a code. _ProjectTree first holds every
        ''' stored project with its parent and state, so the rules can walk any chain; the new rows
        ''' join it after the file is read. Existing rows put their imported parent and state into it
        ''' through UpdateParentProject and UpdateIsActive.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As ImportBase.Criteria)
            RaiseListChangedEvents = False
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT ProjectId, ParentProjectId, IsActive, Code FROM [gl].[Project]"
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' A project with no parent gets 0, which ends the walk up its chain.
                            _ProjectTree.Add(New ProjectModifier With {.ProjectId = dr.GetInteger("ProjectId"), .ProjectParent = dr.GetInteger("ParentProjectId"),
                                                                       .IsActive = dr.GetBoolean("IsActive"), .Code = dr.GetString("Code")})
                        End While
                    End Using
                End Using

                Dim idColumn = criteria.Mappings.First(Function(o) o.ImportClassProperty.Equals("Code")).FileColumn
                Dim projects = GeneralLedger.ProjectLookupInfoList.GetList
                For Each row As DataRow In criteria.Data.Rows
                    Dim code As String = Convert.ToString(row(idColumn))
                    ' A row with a blank code is ignored.
                    If String.IsNullOrWhiteSpace(code) Then Continue For

                    Dim obj As ProjectImport = ProjectImport.GetProject(code)
                    ' With UpdateOnly, a code that no stored project has is dropped.
                    If criteria.UpdateOnly AndAlso obj.Id <= 0 Then Continue For

                    Dim addInvalidValue As Action(Of String, String) = AddressOf obj.InvalidValues.Add
                    Add(obj)

                    For Each mapping As ImportColumnMapping In criteria.Mappings.SelectedMappings
                        If String.IsNullOrWhiteSpace(mapping.FileColumn) OrElse row(mapping.FileColumn) Is Nothing Then Continue For
                        Dim value = Convert.ToString(row(mapping.FileColumn))
                        Dim original = value
                        Try
                            ' The parent's code is converted to its id; a blank result leaves the
                            ' parent as it is.
                            If mapping.ImportClassProperty.Equals("ParentCode") Then
                                value = ImportBase.MapValue(projects, value, addInvalidValue, mapping.ImportClassProperty)
                                If String.IsNullOrWhiteSpace(value) Then Continue For
                            End If
                            mapping.SetValue(Of ProjectImport)(obj, value, original, addInvalidValue, mapping.ImportClassProperty)
                        Catch ex As System.Exception
                            ' A failure on one mapping is recorded against that property; the
                            ' remaining mappings and rows are still processed.
                            obj.InvalidValues.Add(mapping.ImportClassProperty, ex.Message)
                        End Try
                    Next
                Next
            End Using
            ' New rows have no stored entry: they join the tree with their imported parent and state,
            ' so a parent's AllChildrenInactive also counts the children being added under it.
            _ProjectTree.AddRange(From p In Me Where p.Id <= 0
                                  Select New ProjectModifier With {.ProjectId = p.Id, .ProjectParent = p.ParentCode, .IsActive = p.Active, .Code = p.Code})
            RaiseListChangedEvents = True
        End Sub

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
