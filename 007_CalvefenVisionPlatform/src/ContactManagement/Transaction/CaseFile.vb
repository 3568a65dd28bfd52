' Defines a CSLA business object for a CRM case file. Registered properties hold its fields, and
' AddBusinessRules and CanWriteProperty decide which edits are valid and allowed. The data portal
' methods move the object to and from the database through the [crm] stored procedures. A new
' object gets defaults in DataPortal_Create and, when automatic numbering is on, a placeholder
' number; the real number is drawn only when DoInsertUpdate saves the object. Activities,
' documents and links are loaded lazily by their getters, and cheap existence flags are cached for
' the matching Exist properties.
Imports System.Linq
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Reflection
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Security
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Exception

Namespace ContactManagement.Transaction
    <Serializable()> _
    Partial Public Class CaseFile
        Inherits CalvefenBusinessBase(Of CaseFile)
        Implements ILockableObject
        Implements IExtendedProperty
        Implements Common.IDocumentStoreList
        Implements IActivityStoreList
        Implements ICaseFile
        Implements IAutoNoOverride

        ''' <summary>
        ''' Each registration ties a property to its storage in the CSLA field manager, so
        ''' GetProperty, SetProperty, LoadProperty and FieldExists all work through these shared
        ''' descriptors rather than through private fields.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
        Private Shared ReadOnly _CasefileNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.CaseFileNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Description)
        Private Shared ReadOnly _UserProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.User)
        Private Shared ReadOnly _RoleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Role)
        Private Shared ReadOnly _CategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Category)
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Status)
        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Priority)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Project)
        Private Shared ReadOnly _DetailsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Details)
        Private Shared ReadOnly _DetailsHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.DetailsHTML)
        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Issue)
        Private Shared ReadOnly _IssueHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.IssueHTML)
        Private Shared ReadOnly _ResolutionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Resolution)
        Private Shared ReadOnly _ResolutionHTMLProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ResolutionHTML)
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Supplier)
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Customer)
        Private Shared ReadOnly _StartedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.StartedOn)
        Private Shared ReadOnly _CompletedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.CompletedOn)
        Private Shared ReadOnly _DueOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.DueOn)
        ''' <summary>
        ''' The three child-list fields stay empty until their getters first run, which lets
        ''' FieldManager.FieldExists tell whether a list has been loaded yet.
        ''' </summary>
        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(Function(o) o.Activities)
        Private Shared ReadOnly _CaseFileLinksProperty As PropertyInfo(Of CaseFileLinkList) = RegisterProperty(Of CaseFileLinkList)(Function(o) o.CaseFileLinks)
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(o) o.Documents)
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of Core.ExtendedProperties.ExtendedPropertyList) = RegisterProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(Function(o) o.ExtendedProperties)
        ''' <summary>
        ''' Filled on fetch from the VisibilityRole column and on first insert from the role's code;
        ''' CanWriteProperty checks the current user against it for saved objects.
        ''' </summary>
        Private Shared ReadOnly _CurrentVisibilityRoleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.CurrentVisibilityRole)
        ''' <summary>
        ''' These flags cache the result of a cheap Exists query, so the Exist properties can answer
        ''' without loading a whole child list.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.DocumentsExist)
        Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.ActivitiesExist)
        Private Shared ReadOnly _CaseFileLinksExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.CaseFileLinksExist)
        Private Shared ReadOnly _SubCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SubCategory)
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.IsAutomatic)


#Region " Properties "

        ''' <summary>
        ''' Read-only to callers; its value is loaded only by DataPortal_Create, DataPortal_Fetch
        ''' and, for a new object, the id returned by the merge procedure.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' At most 25 characters, and rejected if another row already uses it (see the duplicate
        ''' rule in AddBusinessRules); when IsAutomatic is set, CanWriteProperty blocks direct
        ''' edits.
        ''' </summary>
        <Required>
        <StringLength(25)>
        Public Property CaseFileNumber As String
            Get
                Return GetProperty(_CasefileNumberProperty)
            End Get
            Set
                SetProperty(_CasefileNumberProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Stored in and loaded from the Subject column rather than a column of the same name.
        ''' </summary>
        <Required>
        <StringLength(255)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set
                SetProperty(_DescriptionProperty, Value)
            End Set
        End Property

        <Required>
        Public Property User As Integer
            Get
                Return GetProperty(_UserProperty)
            End Get
            Set
                SetProperty(_UserProperty, Value)
            End Set
        End Property

        <Required>
        Public Property Role As Integer
            Get
                Return GetProperty(_RoleProperty)
            End Get
            Set
                SetProperty(_RoleProperty, Value)
            End Set
        End Property

        <Required>
        Public Property Category As Integer Implements ICaseFile.Category
            Get
                Return GetProperty(_CategoryProperty)
            End Get
            Set
                SetProperty(_CategoryProperty, Value)
            End Set
        End Property

        <Required>
        Public Property Status As Integer
            Get
                Return GetProperty(_StatusProperty)
            End Get
            Set
                SetProperty(_StatusProperty, Value)
            End Set
        End Property

        <Required>
        Public Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set
                SetProperty(_PriorityProperty, Value)
            End Set
        End Property

        Public Property Project As Integer Implements ICaseFile.Project
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set
                SetProperty(_ProjectProperty, Value)
            End Set
        End Property

        Public Property Details As String
            Get
                Return GetProperty(_DetailsProperty)
            End Get
            Set
                SetProperty(_DetailsProperty, Value)
            End Set
        End Property

        Public Property DetailsHTML As String
            Get
                Return GetProperty(_DetailsHTMLProperty)
            End Get
            Set
                SetProperty(_DetailsHTMLProperty, Value)
            End Set
        End Property

        Public Property Issue As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
            Set
                SetProperty(_IssueProperty, Value)
            End Set
        End Property

        Public Property IssueHTML As String
            Get
                Return GetProperty(_IssueHTMLProperty)
            End Get
            Set
                SetProperty(_IssueHTMLProperty, Value)
            End Set
        End Property

        Public Property Resolution As String
            Get
                Return GetProperty(_ResolutionProperty)
            End Get
            Set
                SetProperty(_ResolutionProperty, Value)
            End Set
        End Property

        Public Property ResolutionHTML As String
            Get
                Return GetProperty(_ResolutionHTMLProperty)
            End Get
            Set
                SetProperty(_ResolutionHTMLProperty, Value)
            End Set
        End Property

        Public Property Supplier As Integer Implements ICaseFile.Supplier
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set
                SetProperty(_SupplierProperty, Value)
            End Set
        End Property

        Public Property Customer As Integer Implements ICaseFile.Customer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set
                SetProperty(_CustomerProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only, and CanWriteProperty also refuses it; the value comes only from the database,
        ''' either at fetch or as the output of the merge procedure on save.
        ''' </summary>
        Public ReadOnly Property StartedOn As Nullable(Of Date)
            Get
                Return GetProperty(_StartedOnProperty)
            End Get
        End Property

        Public ReadOnly Property CompletedOn As Nullable(Of Date)
            Get
                Return GetProperty(_CompletedOnProperty)
            End Get
        End Property

        Public Property DueOn As Nullable(Of Date)
            Get
                Return GetProperty(_DueOnProperty)
            End Get
            Set
                SetProperty(_DueOnProperty, Value)
            End Set
        End Property

        Public ReadOnly Property Activities As ActivityStoreList Implements IActivityStoreList.Activities
            Get
                ' The first read loads the list for this Id and type. Every later read calls
                ' RefreshList on the existing list, so each access can query the store again,
                ' including reads made through ActivitiesExist.
                If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                    LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_ActivitiesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_ActivitiesProperty)
            End Get
        End Property

        Public ReadOnly Property CaseFileLinks As CaseFileLinkList
            Get
                ' Loaded once on first access and then reused; unlike Activities, it is not
                ' refreshed on later reads.
                If Not FieldManager.FieldExists(_CaseFileLinksProperty) Then
                    LoadProperty(_CaseFileLinksProperty, CaseFileLinkList.GetList(Id))
                End If
                Return GetProperty(_CaseFileLinksProperty)
            End Get
        End Property

        Public ReadOnly Property Documents As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                ' Loaded once per object on first access, keyed by Id and the runtime type.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As Core.ExtendedProperties.ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property CurrentVisibilityRole As String
            Get
                Return GetProperty(_CurrentVisibilityRoleProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentsExist As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                ' When the list is already loaded, the answer comes from the list itself. A null
                ' list gives Nothing, which reads as False.
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Documents?.Any
                Else
                    ' Otherwise one Exists query runs and its result is cached in the flag. For
                    ' example, two reads before Documents is touched cost a single query; once
                    ' Documents is loaded, the list is used instead.
                    If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                        LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_DocumentsExistProperty)
                End If
            End Get
        End Property

        Public ReadOnly Property ActivitiesExist As Boolean Implements IActivityStoreList.ActivitiesExist
            Get
                ' Reading Activities here also refreshes the loaded list, so this branch can cost
                ' a query on each call.
                If FieldManager.FieldExists(_ActivitiesProperty) Then
                    Return Activities?.Any
                Else
                    If Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
                        LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_ActivitiesExistProperty)
                End If
            End Get
        End Property

        Public ReadOnly Property CaseFileLinksExist As Boolean Implements ICaseFile.CaseFileLinksExist
            Get
                ' For fetched objects the flag is already set by CheckCaseFileLinkList, so the
                ' else branch normally finds the field present and issues no query.
                If FieldManager.FieldExists(_CaseFileLinksProperty) Then
                    Return CaseFileLinks?.Any
                Else
                    If Not FieldManager.FieldExists(_CaseFileLinksExistProperty) Then
                        LoadProperty(_CaseFileLinksExistProperty, CaseFileLinkList.Exists(Id))
                    End If
                    Return ReadProperty(_CaseFileLinksExistProperty)
                End If
            End Get
        End Property

        Public Property SubCategory As Integer
            Get
                Return GetProperty(_SubCategoryProperty)
            End Get
            Set
                SetProperty(_SubCategoryProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Private so it is reachable only through the IAutoNoOverride interface. The answer
        ''' depends on the type's numbering setting, not on this instance.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
            End Get
        End Property

        Public Property IsAutomatic As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set
                SetProperty(_IsAutomaticProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Forces the object dirty even when no value changed. The change notification is raised
        ''' under the Description property name so that listeners and rule checks react as if a
        ''' field was edited.
        ''' </summary>
        Public Sub MarkAsDirty()
            MarkDirty()
            PropertyHasChanged(_DescriptionProperty.Name)
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' For saved objects, nothing is writable unless the current principal is in the stored
            ' visibility role. This check runs first and overrides every rule below.
            If Not IsNew AndAlso Not Principal.CurrentPrincipal.IsInRole(CurrentVisibilityRole) Then
                Return False
            End If
            ' An automatically numbered case keeps its generated or placeholder number.
            If propertyName.Equals("CaseFileNumber") AndAlso IsAutomatic Then
                Return False
            End If
            ' IsAutomatic can only be toggled when the type has automatic numbering turned on.
            If propertyName.Equals("IsAutomatic") AndAlso Not UseAutomaticNumbering Then
                Return False
            End If
            ' Supplier is read as a Boolean here, so any nonzero supplier id locks Customer. For
            ' example, Supplier 12 with Customer 0 makes Customer read-only until Supplier is
            ' cleared to 0; the next check does the same in reverse.
            If propertyName.Equals("Customer") AndAlso Supplier Then
                Return False
            End If
            If propertyName.Equals("Supplier") AndAlso Customer Then
                Return False
            End If
            ' The start and completion dates are never writable by callers; the merge procedure
            ' sets them.
            If propertyName.Equals("StartedOn") OrElse propertyName.Equals(_CompletedOnProperty.Name) Then
                Return False
            End If
            ' SubCategory, Priority and Status stay locked until a positive Category is chosen.
            ' CategoryValuesUpdated has to bypass this when it clears them.
            If propertyName.Equals("SubCategory") AndAlso Category <= 0 Then
                Return False
            End If

            If propertyName.Equals("Priority") AndAlso Category <= 0 Then
                Return False
            End If

            If propertyName.Equals("Status") AndAlso Category <= 0 Then
                Return False
            End If

            ' Anything not refused above falls back to the base class's authorization.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region 'Properties

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Flags a CaseFileNumber already present in [crm].[CaseFile]. The rule is given the
            ' table, the number column and the id column so it can compare against stored rows.
            ValidationRules.AddRule(Of CaseFile, CommonRules.NoDuplicatesAllowedArgs)(
                AddressOf CommonRules.NoDuplicatesAllowed,
                New CommonRules.NoDuplicatesAllowedArgs(
                    _CasefileNumberProperty,
                    "[crm].[CaseFile]",
                    "CaseFileNumber",
                    "CaseFileId"))

            ' These three instance rules react to changes in IsAutomatic, Category and SubCategory
            ' respectively; each is defined below.
            ValidationRules.AddRule(Of CaseFile)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
            ValidationRules.AddRule(Of CaseFile)(AddressOf CategoryValuesUpdated, _CategoryProperty)
            ValidationRules.AddRule(Of CaseFile)(AddressOf IsValidSubCategory, _SubCategoryProperty)

            'Validation rule for Case File matrix combo list
            ValidationRules.AddRule(Of ICaseFile)(AddressOf CommonRules.ValidCaseFilePriority, _PriorityProperty)
            ' The typed rules for Priority and Status use the ICaseFile view of this object, which
            ' exposes Category, Project, Customer and Supplier.
            ValidationRules.AddRule(Of ICaseFile)(AddressOf CommonRules.ValidCaseFileStatus, _StatusProperty)

            ' Each of these checks that the stored id for its property refers to a valid record of
            ' the matching kind.
            ValidationRules.AddRule(AddressOf CommonRules.ValidCustomer, _CustomerProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidSupplier, _SupplierProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidCaseFileCategory, _CategoryProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidCaseFileSubCategory, _SubCategoryProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidProject, _ProjectProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidUser, _UserProperty)
            ValidationRules.AddRule(AddressOf CommonRules.ValidRole, _RoleProperty)
            ' Registered with priority 5, so in CSLA it runs after the priority-0 rules on Role;
            ' it warns rather than blocks when User is not in Role.
            ValidationRules.AddRule(AddressOf CommonRules.WarnIfUserNotInRole, _RoleProperty, 5)

            'Category changes affect status/priority/subcategory

            ValidationRules.AddDependentProperty(_CategoryProperty, _SubCategoryProperty)
            ' Changing Category re-runs the rules on SubCategory, Status and Priority, so a value
            ' that no longer fits the new category is flagged straight away.
            ValidationRules.AddDependentProperty(_CategoryProperty, _StatusProperty)
            ValidationRules.AddDependentProperty(_CategoryProperty, _PriorityProperty)
        End Sub

        ''' <summary>
        ''' Keeps CaseFileNumber in step with the IsAutomatic flag on new objects only. Saved
        ''' objects keep their number whatever the flag says.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(target As CaseFile, e As Csla.Validation.RuleArgs) As Boolean
            ' The rule body runs only when RuleState is zero; otherwise it passes without acting.
            If target.RuleState <> 0 Then Return True
            If target.IsNew Then
                If target.IsAutomatic Then
                    ' Switching on inserts the placeholder text. Switching off clears the number
                    ' only if it still holds that placeholder, so a number the user typed is kept.
                    target.LoadProperty(_CasefileNumberProperty, TransactionAutoNumber.GetDefaultText)
                Else
                    If target.CaseFileNumber.Equals(TransactionAutoNumber.GetDefaultText) Then
                        target.LoadProperty(_CasefileNumberProperty, String.Empty)
                    End If
                End If
                ' LoadProperty does not trigger rules, so the number's own rules (required,
                ' length, duplicates) are re-run by hand after the value changes.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _CasefileNumberProperty)
            End If
            Return True
        End Function

        ''' <summary>
        ''' When Category becomes 0, the three dependent fields are reset to 0. The rule always
        ''' passes; it only changes data.
        ''' </summary>
        Private Shared Function CategoryValuesUpdated(target As CaseFile, e As Csla.Validation.RuleArgs) As Boolean
            If target.Category <> 0 Then Return True
            ' BypassPropertyChecks is needed because CanWriteProperty refuses these three
            ' properties while Category is 0 or less, so plain setters would be refused.
            Using (target.BypassPropertyChecks)
                target.SubCategory = 0
                target.Priority = 0
                target.Status = 0
            End Using
            Return True
        End Function

        Private Shared Function IsValidSubCategory(target As CaseFile, e As Csla.Validation.RuleArgs) As Boolean
            ' For an Integer, Nothing means 0, so an unset sub category is always accepted.
            If target.SubCategory = Nothing Then Return True
            ' The sub category's allowed categories are held as a comma-separated list of ids.
            ' Entries are compared as whole strings: with "3,7,12", Category 7 passes, but
            ' Category 1 fails because "1" is not equal to "12".
            Dim catList As String() = CaseFileSubCategory.GetObject(target.SubCategory).CaseFileCategories.Split(",")

            If Not catList.Contains(Convert.ToString(target.Category)) Then
                e.Description = "Cannot use this sub category on this category"
                Return False
            End If

            Return True
        End Function

#End Region 'Validation Rules

#Region " Factory Methods "

        ''' <summary>
        ''' Private so instances come only from the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Factory method. Loads an object from the database based on CaseNumber.
        ''' </summary>
        ''' <param name="caseNumber">The Document number.</param>
        ''' <returns>A reference to the fetched object.</returns>
        Public Overloads Shared Function GetObject(caseNumber As String) As CaseFile
            ' Looks up the id by number with a parameterised query. If no row matches, the result
            ' is Nothing and the method throws DoesNotExistException. Otherwise it calls the
            ' integer overload of GetObject, which goes through the normal fetch.
            Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @CaseNumber", "CaseFileId", "[crm].[CaseFile]", "CaseFileNumber"), "@CaseNumber", caseNumber)
            If Id.HasValue Then
                Return GetObject(Id.Value)
            Else
                Throw New DoesNotExistException(GetType(CaseFile))
            End If
        End Function


#End Region 'Factory Methods

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()
            ' The Id must be loaded before the extended property list below, because that list is
            ' keyed by type name and Id.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_UserProperty, Principal.CurrentPrincipal.UserId)
            ' Category, Priority and Status start from the CRM defaults, so new objects usually
            ' begin with SubCategory, Priority and Status writable.
            LoadProperty(_RoleProperty, 1)
            LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(CaseFile).Name, Id))
            LoadProperty(_CategoryProperty, Defaults.CRM.Category)
            LoadProperty(_PriorityProperty, Defaults.CRM.CaseFilePriority)
            LoadProperty(_StatusProperty, Defaults.CRM.CaseFileStatus)
            ' With automatic numbering, the number is only the placeholder text until
            ' DoInsertUpdate draws a real number at insert time.
            If UseAutomaticNumbering Then
                LoadProperty(_CasefileNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' Runs after all defaults are loaded, so the base class works with the populated
            ' values.
            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Called by the server-side DataPortal to fetch an existing object.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CaseFile, Integer))

            ' The procedure is given the current user's id as well as the case id. If it returns
            ' no row, DoesNotExistException is thrown.
            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getCaseFile]"
                    cmd.Parameters.AddWithValue("@CaseFileId", criteria.Value)
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New DoesNotExistException(GetType(CaseFile))
                        LoadProperty(_IdProperty, dr.GetInteger("CaseFileId"))
                        LoadProperty(_CasefileNumberProperty, dr.GetString("CaseFileNumber"))
                        ' IsAutomatic is not read from the row. It mirrors the type's current
                        ' numbering setting, which for a saved object locks CaseFileNumber in
                        ' CanWriteProperty whenever automatic numbering is on.
                        LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                        LoadProperty(_DescriptionProperty, dr.GetString("Subject"))
                        LoadProperty(_CustomerProperty, dr.GetInteger("CustomerId"))
                        LoadProperty(_SupplierProperty, dr.GetInteger("SupplierId"))
                        LoadProperty(_CategoryProperty, dr.GetInteger("CaseFileCategoryId"))
                        LoadProperty(_SubCategoryProperty, dr.GetInteger("CaseFileSubCategoryId"))
                        LoadProperty(_PriorityProperty, dr.GetInteger("PriorityId"))
                        LoadProperty(_StatusProperty, dr.GetInteger("StatusId"))
                        LoadProperty(_ProjectProperty, dr.GetInteger("ProjectId"))
                        LoadProperty(_RoleProperty, dr.GetInteger("RoleId"))
                        LoadProperty(_UserProperty, dr.GetInteger("UserId"))
                        LoadProperty(_StartedOnProperty, dr.GetNullableDateTime("StartedOn"))
                        LoadProperty(_CompletedOnProperty, dr.GetNullableDateTime("CompletedOn"))
                        LoadProperty(_DetailsProperty, dr.GetString("Details"))
                        LoadProperty(_IssueProperty, dr.GetString("Issue"))
                        LoadProperty(_ResolutionProperty, dr.GetString("Resolution"))
                        LoadProperty(_DetailsHTMLProperty, dr.GetString("DetailsHTML"))
                        LoadProperty(_IssueHTMLProperty, dr.GetString("IssueHTML"))
                        LoadProperty(_ResolutionHTMLProperty, dr.GetString("ResolutionHTML"))

                        LoadProperty(_CurrentVisibilityRoleProperty, dr.GetString("VisibilityRole"))

                        ' The audit fields are assigned directly rather than through the property
                        ' system.
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

                        ' Loaded after the Id so the list is keyed to this case. The link
                        ' existence flag is cached in the same pass so CaseFileLinksExist needs no
                        ' later query.
                        LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(CaseFile).Name, Id))
                        CheckCaseFileLinkList()

                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share one routine; the attribute wraps each call in a
        ''' TransactionScope, so the number, the merge, child saves and the log entry commit or roll
        ''' back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Called by the server-side DataPortal to delete an object.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of CaseFile, Integer))

            ' The delete is logged before the procedure runs. Both happen inside the same
            ' transaction scope, so a failed delete also rolls back the log entry.
            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteCaseFile]"
                    cmd.Parameters.AddWithValue("@CaseFileId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()

            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The real automatic number is drawn only here, inside the save transaction, and
                ' only for new objects. A rolled-back insert therefore does not save the number
                ' with any case.
                If IsAutomatic AndAlso IsNew Then LoadProperty(_CasefileNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeCaseFile]"
                    ' @CaseFileId is two-way: the current Id goes in and, for a new row, the merge
                    ' procedure returns the stored id, which is read back below.
                    Dim idParam As SqlParameter = cmd.Parameters.AddWithValue("@CaseFileId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    ' @LastModifiedOn is output only, so its initial value is just a placeholder;
                    ' the server's timestamp replaces it.
                    Dim lastModifiedOn As SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModifiedOn.Direction = ParameterDirection.Output

                    cmd.Parameters.AddWithValue("@CaseFileNumber", CaseFileNumber)
                    cmd.Parameters.AddWithValue("@Subject", Description)
                    cmd.Parameters.AddWithValue("@CaseFileCategoryId", Category)
                    cmd.Parameters.AddWithValue("@StatusId", Status)
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@RoleId", Role)
                    cmd.Parameters.AddWithValue("@UserId", User)
                    cmd.Parameters.AddWithValue("@Details", Details)
                    cmd.Parameters.AddWithValue("@Issue", Issue)
                    cmd.Parameters.AddWithValue("@Resolution", Resolution)
                    cmd.Parameters.AddWithValue("@DetailsHTML", DetailsHTML)
                    cmd.Parameters.AddWithValue("@IssueHTML", IssueHTML)
                    cmd.Parameters.AddWithValue("@ResolutionHTML", ResolutionHTML)
                    cmd.Parameters.AddWithValue("@PriorityId", Priority)
                    cmd.Parameters.AddWithValue("@CaseFileSubCategoryId", SubCategory)

                    ' Customer and Supplier are sent only when exactly one of them is set. For
                    ' example, Customer 5 with Supplier 0 sends @CustomerId = 5; when both are 0
                    ' or both are nonzero, neither parameter is sent.
                    If Customer > 0 AndAlso Supplier = 0 Then
                        cmd.Parameters.AddWithValue("@CustomerId", Customer)
                    End If
                    If Supplier > 0 AndAlso Customer = 0 Then
                        cmd.Parameters.AddWithValue("@SupplierId", Supplier)
                    End If

                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    ' An empty date is sent as DBNull. SqlDbType is set explicitly because a
                    ' DBNull value gives the parameter no type, and the InputOutput direction lets
                    ' the procedure return the dates it decides.
                    Dim startedDate As SqlParameter = cmd.Parameters.AddWithValue("@StartedOn", IIf(StartedOn.HasValue, StartedOn.GetValueOrDefault, DBNull.Value))
                    startedDate.SqlDbType = SqlDbType.DateTime
                    startedDate.Direction = ParameterDirection.InputOutput
                    Dim completedDate As SqlParameter = cmd.Parameters.AddWithValue("@CompletedOn", IIf(CompletedOn.HasValue, CompletedOn.GetValueOrDefault, DBNull.Value))
                    completedDate.SqlDbType = SqlDbType.DateTime
                    completedDate.Direction = ParameterDirection.InputOutput


                    'Fetch startdate and completed date since those are set in the stored proc
                    cmd.ExecuteNonQuery()
                    ' The returned dates replace the local values, with DBNull mapped back to
                    ' Nothing; this is the only path by which StartedOn and CompletedOn change.
                    If Not IsDBNull(cmd.Parameters("@StartedOn").Value) Then LoadProperty(_StartedOnProperty, Convert.ToDateTime(cmd.Parameters("@StartedOn").Value)) Else LoadProperty(_StartedOnProperty, Nothing)
                    If Not IsDBNull(cmd.Parameters("@CompletedOn").Value) Then LoadProperty(_CompletedOnProperty, Convert.ToDateTime(cmd.Parameters("@CompletedOn").Value)) Else LoadProperty(_CompletedOnProperty, Nothing)

                    _LastModifiedDateTime = lastModifiedOn.Value

                    ' IsNew is still True at this point during an insert, so the creation fields,
                    ' the returned id and the visibility role are set only on the first save.
                    If IsNew Then
                        LoadProperty(_CurrentVisibilityRoleProperty, RoleDetailInfo.GetObject(Role).Code)
                        LoadProperty(_IdProperty, idParam.Value)
                        _CreatedBy = Principal.CurrentPrincipal.UserName
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' Children are saved after the parent row exists and its Id is loaded. The log
                    ' entry then records Create or Amend, using the same IsNew test.
                    FieldManager.UpdateChildren(Me)
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Amend))
                End Using
            End Using
        End Sub

#End Region 'Data Access

#Region " Links "

        ''' <summary>
        ''' Records at fetch time whether the case has links, so CaseFileLinksExist needs no
        ''' further query.
        ''' </summary>
        Private Sub CheckCaseFileLinkList()
            ' Stores the flag without loading the link list, so CaseFileLinks stays unloaded until
            ' it is read.
            LoadProperty(_CaseFileLinksExistProperty, CaseFileLinkList.Exists(Id))
        End Sub

#End Region

#Region " ILockableObject "

        ''' <summary>
        ''' The lock interface identifies a case by its Id and shows its case number as the
        ''' description.
        ''' </summary>
        Private ReadOnly Property LockId As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property LockDescription As String Implements ILockableObject.Description
            Get
                Return CaseFileNumber
            End Get
        End Property

#End Region 'ILockableObject

#Region " IExtendedProperty "
        ''' <summary>
        ''' Extended properties are attached to the case through its Id, matching the key used when
        ''' the list is loaded.
        ''' </summary>
        Private ReadOnly Property ParentID As Integer Implements IExtendedProperty.ParentID
            Get
                Return Id
            End Get
        End Property
#End Region 'IExtendedProperty

    End Class

End Namespace
