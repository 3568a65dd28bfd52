' Represents one project row during an import: a CSLA editable object holding code, name,
' description, active flag, notes, parent project id and extended properties. It is fetched by
' code from the expanded project view, or created as a new object when that code is not found.
' Validation runs in two priority passes. The priority-5 rules check the code against stored
' projects and against the other import rows, and on update they copy the row's parent and active
' values into the parent list's shared project tree. The priority-10 rules then ask that list
' whether the resulting tree is valid, so these rules expect the row's parent to be a
' ProjectImportList.
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel

Namespace Import


    <Serializable()>
    <TypeDescriptionProvider(GetType(Core.CalvefenTypeDescriptionProvider(Of ProjectImport)))>
    Partial Public Class ProjectImport
        Inherits ImportBusinessBase(Of ProjectImport)
        Implements IExtendedProperty


#Region "Business Properties and Methods"

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        ''' <summary>
        ''' Id also serves as the owner id for the extended properties interface.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Code)
        <ImportProperty("Code"), IgnoreForUpdate(),
                    StringLength(25),
                    RequiredForNew(),
                    RequiredForUpdate()>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        <ImportProperty("Description"),
               StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Name)
        <ImportProperty("Name"), RequiredForNew(),
                StringLength(50)>
        Public Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NameProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Active)
        <ImportProperty("IsActive")>
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The list is loaded with owner id 0 for new rows and with the project's Id on fetch.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties)
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentProjectDetailsProperty As PropertyInfo(Of Platform.GeneralLedger.ProjectDetailInfo) = RegisterProperty(Of Platform.GeneralLedger.ProjectDetailInfo)(Function(p) p.ParentProjectDetails)
        Private ReadOnly Property ParentProjectDetails As Platform.GeneralLedger.ProjectDetailInfo
            Get
                ' The details are reloaded when they were never loaded or when the cached Id no
                ' longer equals ParentCode. For example, if ParentCode changes from 12 to 15, the
                ' cached Id 12 no longer matches, so the details for 15 are fetched.
                If Not (FieldManager.FieldExists(_ParentProjectDetailsProperty) AndAlso ReadProperty(_ParentProjectDetailsProperty).Id = ParentCode) Then
                    LoadProperty(_ParentProjectDetailsProperty, Platform.GeneralLedger.ProjectDetailInfo.GetObject(ParentCode))
                End If

                Return GetProperty(_ParentProjectDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only on fetch when the stored parent is not NULL; otherwise it stays 0.
        ''' </summary>
        Dim _originalParentProjectId As Integer = 0
        ''' <summary>
        ''' ParentCode holds a parent project id, loaded from ParentProjectId, not a project code.
        ''' </summary>
        Private Shared ReadOnly _ParentCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.ParentCode)
        <ImportProperty("@ParentProjectId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProjectLookUpEdit")>
        Public Property ParentCode As Integer
            Get
                Return GetProperty(_ParentCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ParentCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
        <WarnPossibleTruncation(),
                StringLength(32767),
                ImportProperty("@Notes")>
        Public Property Notes As String
            Get
                Return GetProperty(_notesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_notesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Once a stored project has a code, the code cannot be rewritten. For example, a fetched
        ''' project with Code "P100" returns False, while an existing row with an empty code and
        ''' every new row fall through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_CodeProperty.Name) AndAlso Not IsNew Then
                Return String.IsNullOrEmpty(Code)
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' This registers the shared duplicate rule against the Code column of the stored
            ' project table, with ProjectId as the key column.
            ValidationRules.AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed,
                                            New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[gl].[Project]",
                                                                                                   "Code", "ProjectId", Nothing), 5)
            ' This rule checks duplicates among the rows of this import rather than the database.
            ValidationRules.AddRule(Of ProjectImport)(AddressOf CodeIsUnique, _CodeProperty, 5)

            'Parent project
            ValidationRules.AddRule(Of ProjectImport)(AddressOf UpdateParentProject, _ParentCodeProperty, 5)

            'Active changes
            ValidationRules.AddRule(Of ProjectImport)(AddressOf UpdateIsActive, _ActiveProperty, 5)

            'Side effect rules
            ValidationRules.AddRule(Of ProjectImport)(AddressOf ValidateParentProject, _ParentCodeProperty, 10)

            ValidationRules.AddRule(Of ProjectImport)(AddressOf ValidIsActive, _ActiveProperty, 10)

        End Sub

        ''' <summary>
        ''' A code may stand on one row of the import only. A row with no parent list or no code is
        ''' not checked.
        ''' </summary>
        Private Shared Function CodeIsUnique(ByVal target As ProjectImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The comparison ignores case, and the count includes the row itself, so one match
            ' passes. For example, rows "p1" and "P1" give a count of 2, and the rule fails.
            Dim listInstance = TryCast(target.Parent, ProjectImportList)
            If listInstance IsNot Nothing AndAlso Not String.IsNullOrEmpty(target.Code) Then
                e.Description = "Found duplicate project code."
                Return (From obj In listInstance Where String.Equals(obj.Code, target.Code, StringComparison.OrdinalIgnoreCase)).Count <= 1
            End If
            Return True
        End Function

        Private Shared Function ValidIsActive(ByVal target As ProjectImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Only a stored project (Id > 0) being set inactive is checked. The list's
            ' AllChildrenInactive decides whether any child in the tree is still active.
            If target.Id > 0 AndAlso Not target.Active AndAlso Not CType(target.Parent, ProjectImportList).AllChildrenInactive(target.Id) Then
                e.Description = "This project cannot be marked inactive as it has one or more active children in it's project structure"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function UpdateIsActive(ByVal target As ProjectImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' This runs only for stored projects during the OnUpdate pass. The tree entry is
            ' matched by ProjectId and must exist, since its property is set directly on the
            ' result.
            If target.Id > 0 AndAlso target.RuleState = ValidationRuleState.OnUpdate Then
                CType(target.Parent, ProjectImportList)._ProjectTree.FirstOrDefault(Function(c As ProjectImportList.ProjectModifier) c.ProjectId = target.Id).IsActive = target.Active
            End If

            Return True

        End Function

        Private Shared Function UpdateParentProject(ByVal target As ProjectImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.Id > 0 AndAlso target.RuleState = ValidationRuleState.OnUpdate Then
                ' Same pattern as UpdateIsActive, writing the new parent id into the tree entry
                ' instead of the active flag.
                CType(target.Parent, ProjectImportList)._ProjectTree.FirstOrDefault(Function(c As ProjectImportList.ProjectModifier) c.ProjectId = target.Id).ProjectParent = target.ParentCode
            End If
            Return True

        End Function

        Private Shared Function ValidateParentProject(ByVal target As ProjectImport, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Unlike the tree update rules, this check also covers new rows. Any positive parent
            ' id is checked through the list's ParentProjectValid, using this row's Id.
            If target.ParentCode > 0 AndAlso Not CType(target.Parent, ProjectImportList).ParentProjectValid(target.Id) Then
                e.Description = "This project cannot be a sub project of the selected"
                Return False
            End If

            Return True

        End Function

#End Region

#Region "Constructors/Factory Methods"

        Public Sub New()
            'do not use default constructor. Objects must be factory created to initialise correctly 
        End Sub

        Public Shared Function GetProject(ByVal code As String) As ProjectImport
            ' If no project has this code, the fetch returns a new object instead of failing.
            Return DataPortal.Fetch(Of ProjectImport)(New SingleCriteria(Of ProjectImport, String)(code))
        End Function

#End Region

#Region "Private/Protected methods"
        Protected Overrides Sub DataPortal_Create()

            ' Defaults for a new row are an id from GetNextId and Active set to True. The base
            ' create runs only after these loads, and MarkNew runs last.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Project", 0))
            MyBase.DataPortal_Create()
            MarkNew()

        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProjectImport, String))

            Using ctx = ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Only the code value is sent as a parameter; the view and column names are
                    ' fixed text.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", "[gl].[ProjectExpanded]", "Code")
                    cmd.Parameters.AddWithValue("@Code", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        If Not dr.Read Then
                            ' An unknown code becomes a new project with its rules checked at
                            ' once. Code is not loaded here, so it stays empty until the import
                            ' sets it.
                            DataPortal_Create()
                            CheckRules()
                            Exit Sub
                        End If

                        With dr
                            LoadProperty(_IdProperty, .GetInteger("ProjectId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_NameProperty, .GetString("Name"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_notesProperty, .GetString("Notes"))

                            ' A NULL parent leaves ParentCode at 0, which ValidateParentProject
                            ' treats as having no parent.
                            If Not .IsDBNull("ParentProjectId") Then
                                LoadProperty(_ParentCodeProperty, .GetInteger("ParentProjectId"))
                                _originalParentProjectId = .GetInteger("ParentProjectId")
                            End If

                            ' This is loaded after Id so the list belongs to this project.
                            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Project", Id))

                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' A data portal command that reports whether a proposed parent would make an invalid
        ''' project hierarchy.
        ''' </summary>
        <Serializable()>
        Private Class ProjectHierarchyCommand
            Inherits CommandBase

            Private _result As Boolean = False
            Private _projectId As Integer = 0
            Private _parentProjectId As Integer = 0
            Private _originalParentProjectId As Integer = 0

            ''' <summary>
            ''' The second argument is the original parent id and the third is the new parent; the
            ''' names are easy to swap.
            ''' </summary>
            Public Shared Function IsProjectValid(ByVal projectId As Integer, ByVal originalProjectId As Integer, ByVal parentProjectId As Integer) As Boolean
                Dim cmd As New ProjectHierarchyCommand With {._projectId = projectId,
                                                                 ._parentProjectId = parentProjectId,
                                                                 ._originalParentProjectId = originalProjectId}

                cmd = DataPortal.Execute(cmd)
                Return cmd._result
            End Function

            Protected Overrides Sub DataPortal_Execute()

                ' The result starts as valid and becomes invalid only when the query returns a
                ' row.
                _result = True

                Using ctx = ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cmd = ctx.Connection.CreateCommand
                        cmd.CommandType = CommandType.Text
                        ' The function receives the project and its original parent, and the query
                        ' looks for the new parent among the ids it returns. For example, for
                        ' project 7 with new parent 12, if the function yields 12, ExecuteScalar
                        ' returns a value and the result is False.
                        cmd.CommandText = String.Format("SELECT {0} FROM {1}({2},{3}) WHERE {0} = @NewParentProjectId", "ProjectId", "[gl].[InvalidProjectHierarchy]", "@ProjectId", "@ParentProjectId")
                        cmd.Parameters.AddWithValue("@ProjectId", _projectId)
                        cmd.Parameters.AddWithValue("@ParentProjectId", _originalParentProjectId)
                        cmd.Parameters.AddWithValue("@NewParentProjectId", _parentProjectId)
                        Dim projectCount = cmd.ExecuteScalar

                        If projectCount IsNot Nothing Then
                            _result = False
                        End If

                    End Using
                End Using

            End Sub

        End Class

#End Region

    End Class


End Namespace
