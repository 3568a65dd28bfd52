' Holds one insurance policy record from the [fa].[Insurance] table as a CSLA editable business
' object, with its policy dates, amounts, type and supplier, plus links to pictures, documents,
' case files, activities, notes and reminders. Each value is stored in a registered managed
' property, and the related lists and existence flags are loaded from the database the first time
' they are read. Business rules check that the code is unique, that the chosen type and supplier
' exist and are active, and that the expiry date is not before the start date. The data portal
' methods create the defaults, fetch one row by id, save through a single merge procedure inside a
' transaction and then save the child objects, or delete through a stored procedure. When
' automatic numbering is configured for this type, Code holds placeholder text until the insert
' draws the real number.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.ContactManagement
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common

Namespace FixedAssets

    ''' <summary>
    ''' Represents the details of an Insurance
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Insurance
        Inherits CalvefenBusinessBase(Of Insurance)
        Implements ILockableObject
        Implements ICloneAsNew
        Implements IPictureList
        Implements IDocumentStoreList
        Implements ICaseFileStoreList
        Implements IActivityStoreList
        Implements INotesExist
        Implements IRemindersExist
        Implements IAutoNoOverride


#Region " Private Members "

#Region " Property Info "
        ''' <summary>
        ''' Each PropertyInfo registers a managed field with CSLA's field manager. CanWriteProperty
        ''' matches on the public names "Code" and "IsAutomatic" as strings, so renaming those
        ''' properties also means changing that check.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("InsuranceId"))
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Code"))
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description"))
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ExtendedDescription"))
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("Active"))
        Private Shared ReadOnly _InsuranceTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("InsuranceType"))
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Remarks"))
        Private Shared ReadOnly _PolicyNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PolicyNumber"))
        Private Shared ReadOnly _PolicyStartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("PolicyStartDate"))
        Private Shared ReadOnly _PolicyExpiryDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(New PropertyInfo(Of Nullable(Of Date))("PolicyExpiryDate"))
        Private Shared ReadOnly _AnnualPremiumProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("AnnualPremium"))
        Private Shared ReadOnly _InsuredAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("InsuredAmount"))
        Private Shared ReadOnly _ReplacementCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ReplacementCost"))
        Private Shared ReadOnly _InsuredAtFairMarketValueProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("InsuredAtFairMarketValue"))
        Private Shared ReadOnly _InsuranceSupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("InsuranceSupplier"))
        ''' <summary>
        ''' The list properties are not filled by fetch; their getters load them on first read, so
        ''' FieldExists tells whether a list has been loaded yet.
        ''' </summary>
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureList) = RegisterProperty(Of PictureList)(New PropertyInfo(Of PictureList)("Pictures"))
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(New PropertyInfo(Of DocumentStoreList)("Documents"))
        Private Shared ReadOnly _InsuranceFixedAssetsProperty As PropertyInfo(Of InsuranceFixedAssetList) = RegisterProperty(Of InsuranceFixedAssetList)(New PropertyInfo(Of InsuranceFixedAssetList)("InsuranceFixedAssets"))
        ''' <summary>
        ''' Both detail objects are lookups keyed on InsuranceType and InsuranceSupplier; their
        ''' getters reload them whenever the cached object's Id no longer matches the current key.
        ''' </summary>
        Private Shared ReadOnly _InsuranceTypeDetails As PropertyInfo(Of InsuranceTypeDetailInfo) = RegisterProperty(Of InsuranceTypeDetailInfo)(New PropertyInfo(Of InsuranceTypeDetailInfo)("InsuranceTypeDetails", RelationshipTypes.LazyLoad))
        Private Shared ReadOnly _InsuranceSupplierDetails As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(New PropertyInfo(Of SupplierDetailInfo)("InsuranceSupplierDetails", RelationshipTypes.LazyLoad))
        Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(New PropertyInfo(Of CaseFileStoreList)("CaseFiles"))
        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(New PropertyInfo(Of ActivityStoreList)("Activities"))
        ''' <summary>
        ''' These flags cache the result of a lighter existence query, so asking whether related
        ''' records exist does not require loading the whole list.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("DocumentsExist"))
        Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ActivitiesExist"))
        Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("CaseFilesExist"))
        Private Shared ReadOnly _PicturesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("PicturesExist"))
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsAutomatic"))
        ''' <summary>
        ''' Nullable flags kept as private fields: Nothing means not yet queried, and the Reset
        ''' methods set them back to Nothing so the next read queries the database again.
        ''' </summary>
        Private Shared ReadOnly _NotesExistsProperty As PropertyInfo(Of Nullable(Of Boolean)) = RegisterProperty(Of Nullable(Of Boolean))(Function(c) c.NotesExist, RelationshipTypes.PrivateField)
        Private Shared ReadOnly _RemindersExistsProperty As PropertyInfo(Of Nullable(Of Boolean)) = RegisterProperty(Of Nullable(Of Boolean))(Function(c) c.RemindersExist, RelationshipTypes.PrivateField)
#End Region

#End Region

#Region " Public Properties & Methods "

#Region " Properties "
        ''' <summary>
        ''' Set from GetNextId on create and clone, then replaced by the id returned by the merge
        ''' procedure when the object is saved.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code is also checked for duplicates in AddBusinessRules, and CanWriteProperty makes it
        ''' read-only while IsAutomatic is true.
        ''' </summary>
        <Required(), StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        <Required(), StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        <StringLength(100)>
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the id of an insurance type record; ValidInsuranceType resolves it through
        ''' InsuranceTypeDetails to check that the type exists and is active.
        ''' </summary>
        Public Property InsuranceType() As Integer
            Get
                Return GetProperty(_InsuranceTypeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_InsuranceTypeProperty, value)
            End Set
        End Property

        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property

        <StringLength(50)>
        Public Property PolicyNumber() As String
            Get
                Return GetProperty(_PolicyNumberProperty)
            End Get
            Set(value As String)
                SetProperty(_PolicyNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to today on create and clone. A change here also re-runs the rules for
        ''' PolicyExpiryDate because of the dependency declared in AddBusinessRules.
        ''' </summary>
        Public Property PolicyStartDate() As Date
            Get
                Return GetProperty(_PolicyStartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_PolicyStartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Nothing means the policy has no expiry; in that case ValidPolicyExpiryDate passes and
        ''' DoInsertUpdate sends no expiry parameter.
        ''' </summary>
        Public Property PolicyExpiryDate() As Nullable(Of Date)
            Get
                Return GetProperty(_PolicyExpiryDateProperty)
            End Get
            Set(value As Nullable(Of Date))
                SetProperty(_PolicyExpiryDateProperty, value)
            End Set
        End Property

        Public Property AnnualPremium() As Decimal
            Get
                Return GetProperty(_AnnualPremiumProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_AnnualPremiumProperty, value)
            End Set
        End Property

        Public Property InsuredAmount() As Decimal
            Get
                Return GetProperty(_InsuredAmountProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_InsuredAmountProperty, value)
            End Set
        End Property

        Public Property ReplacementCost() As Decimal
            Get
                Return GetProperty(_ReplacementCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ReplacementCostProperty, value)
            End Set
        End Property

        Public Property InsuredAtFairMarketValue() As Boolean
            Get
                Return GetProperty(_InsuredAtFairMarketValueProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_InsuredAtFairMarketValueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the id of the supplier record that ValidInsuranceSupplier resolves through
        ''' InsuranceSupplierDetails.
        ''' </summary>
        Public Property InsuranceSupplier() As Integer
            Get
                Return GetProperty(_InsuranceSupplierProperty)
            End Get
            Set(value As Integer)
                SetProperty(_InsuranceSupplierProperty, value)
            End Set
        End Property

        Public ReadOnly Property Pictures() As PictureList Implements IPictureList.Pictures
            Get
                ' The list is loaded once on first read, keyed by this object's Id and runtime
                ' type; later reads return the same list without querying again.
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    LoadProperty(_PicturesProperty, PictureList.GetList(Me.Id, Me.GetType))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        Public ReadOnly Property Documents() As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded eagerly in DataPortal_Create and DataPortal_Fetch, so unlike the other lists it
        ''' needs no first-read check; FieldManager.UpdateChildren saves it with the parent.
        ''' </summary>
        Public ReadOnly Property InsuranceFixedAssets() As InsuranceFixedAssetList
            Get
                Return GetProperty(_InsuranceFixedAssetsProperty)
            End Get
        End Property

        Private ReadOnly Property InsuranceTypeDetails As InsuranceTypeDetailInfo
            Get
                ' Example: if InsuranceType changes from 3 to 5, the cached detail still has Id 3,
                ' 3 <> 5, so GetObject(5) replaces it before the rule reads it.
                If Not FieldManager.FieldExists(_InsuranceTypeDetails) OrElse
                    ReadProperty(_InsuranceTypeDetails).Id <> InsuranceType Then
                    LoadProperty(_InsuranceTypeDetails, FixedAssets.InsuranceTypeDetailInfo.GetObject(InsuranceType))
                End If
                Return GetProperty(_InsuranceTypeDetails)
            End Get
        End Property

        Private ReadOnly Property InsuranceSupplierDetails As SupplierDetailInfo
            Get
                ' Works the same way as InsuranceTypeDetails, keyed on InsuranceSupplier, so a
                ' changed supplier id always gets fresh details.
                If Not FieldManager.FieldExists(_InsuranceSupplierDetails) OrElse
                    ReadProperty(_InsuranceSupplierDetails).Id <> InsuranceSupplier Then
                    LoadProperty(_InsuranceSupplierDetails, SupplierDetailInfo.GetObject(InsuranceSupplier))
                End If
                Return GetProperty(_InsuranceSupplierDetails)
            End Get
        End Property

        Public ReadOnly Property CaseFiles As CaseFileStoreList Implements Contactmanagement.ICaseFileStoreList.CaseFiles
            Get
                ' Unlike Pictures and Documents, every read after the first calls RefreshList, so
                ' each access of CaseFiles queries the store again.
                If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesProperty, ContactManagement.CaseFileStoreList.GetList(Me.Id, Me.GetType))
                Else
                    GetProperty(_CaseFilesProperty).RefreshList(Me.Id, Me.GetType)
                End If

                Return GetProperty(_CaseFilesProperty)
            End Get
        End Property

        Public ReadOnly Property Activities As ActivityStoreList Implements Contactmanagement.IActivityStoreList.Activities
            Get
                ' Like CaseFiles, the activity list is refreshed on every read after the first.
                If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                    LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Me.Id, Me.GetType))
                Else
                    GetProperty(_ActivitiesProperty).RefreshList(Me.Id, Me.GetType)
                End If

                Return GetProperty(_ActivitiesProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentsExist As Boolean Implements Common.IDocumentStoreList.DocumentsExist
            Get
                ' If the full list is loaded, the answer comes from its current contents,
                ' including unsaved additions and removals; otherwise the Exists query runs once
                ' and its result is cached in the flag.
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Me.Documents.Any
                ElseIf Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                    LoadProperty(_DocumentsExistProperty, Common.DocumentStoreList.Exists(Me.Id, Me.GetType))
                End If

                Return ReadProperty(_DocumentsExistProperty)
            End Get
        End Property

        Public ReadOnly Property ActivitiesExist As Boolean Implements Contactmanagement.IActivityStoreList.ActivitiesExist
            Get
                If FieldManager.FieldExists(_ActivitiesProperty) Then
                    Return Me.Activities.Any
                ElseIf Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
                    LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Me.Id, Me.GetType))
                End If

                Return ReadProperty(_ActivitiesExistProperty)
            End Get
        End Property

        Public ReadOnly Property CaseFilesExist As Boolean Implements Contactmanagement.ICaseFileStoreList.CaseFilesExist
            Get
                ' Answers from the loaded list when there is one; otherwise it runs
                ' CaseFileStoreList.Exists, stores the result in the flag and returns it.
                If FieldManager.FieldExists(_CaseFilesProperty) Then
                    Return Me.CaseFiles.Any
                ElseIf Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesExistProperty, CaseFileStoreList.Exists(Me.Id, Me.GetType))
                End If

                Return ReadProperty(_CaseFilesExistProperty)
            End Get
        End Property

        Public ReadOnly Property PicturesExist As Boolean Implements Common.IPictureList.PicturesExist
            Get
                ' Answers from the loaded picture list when there is one; otherwise it runs
                ' PictureList.Exists, stores the result and returns it.
                If FieldManager.FieldExists(_PicturesProperty) Then
                    Return Me.Pictures.Any
                ElseIf Not FieldManager.FieldExists(_PicturesProperty) Then
                    LoadProperty(_PicturesExistProperty, PictureList.Exists(Me.Id, Me.GetType))
                End If

                Return ReadProperty(_PicturesExistProperty)
            End Get
        End Property


        ''' <summary>
        ''' Asks TransactionAutoNumber whether automatic numbering is configured for this type. The
        ''' answer sets the defaults in create, clone and fetch, and decides whether IsAutomatic can
        ''' be written.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return Common.TransactionAutoNumber.UseAutoGenerator(Me.GetType)
            End Get
        End Property

        ''' <summary>
        ''' When true on a new object, Code shows the default placeholder text and cannot be
        ''' written; the real number is drawn from TransactionAutoNumber.GetNext only when the
        ''' record is inserted.
        ''' </summary>
        Public Property IsAutomatic() As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property
#End Region

#Region " Methods "

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
        End Sub

#Region " ILockableObject "
        ''' <summary>
        ''' The interface members are implemented privately, so the lock description and id are
        ''' reachable only through ILockableObject.
        ''' </summary>
        Private ReadOnly Property LockableDescription As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property LockableId As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

#Region " ICloneAsNew "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            'mark object as new
            MarkNew()
            ' A fresh provisional id keeps the copy from sharing the source record's id before the
            ' merge procedure assigns the real one.
            SetProperty(_IdProperty, GetNextId)
            'set any unecessary properties to their defaults
            LoadProperty(_CodeProperty, If(UseAutomaticNumbering, TransactionAutoNumber.GetDefaultText, String.Empty))
            SetProperty(_ActiveProperty, True)
            SetProperty(_PolicyStartDateProperty, Date.Today)
            SetProperty(_PolicyExpiryDateProperty, Nothing)
            ' LoadProperty runs no rules and raises no change notice, so this call triggers Code's
            ' rules, including the duplicate check, and notifies bindings explicitly.
            PropertyHasChanged(_CodeProperty.Name)
        End Sub

#End Region

#Region " INotesExist "

        Private ReadOnly Property NotesExist As Boolean Implements INotesExist.NotesExist
            Get
                ' Runs once until ResetNotesExistStatus clears the flag: RecordExists is true when
                ' this insurance row has a non-null Notes column.
                If Not ReadProperty(_NotesExistsProperty).HasValue Then
                    ' Only the id is passed as a SQL parameter; the table and column names are
                    ' fixed literals placed by String.Format.
                    LoadProperty(_NotesExistsProperty, ScalarCommand.RecordExists( _
                        String.Format("SELECT NULL FROM {0} 
                                                                                        WHERE {1} = @Id 
                                                                                        AND {2} IS NOT NULL", "[fa].[Insurance]", "InsuranceId", "Notes"),
                        "@Id", Id))
                End If

                Return GetProperty(_NotesExistsProperty).GetValueOrDefault
            End Get
        End Property

        Private Sub ResetNotesExistStatus() Implements INotesExist.ResetExistsStatus
            LoadProperty(_NotesExistsProperty, Nothing)
        End Sub

#End Region

#Region " IRemindersExist "

        Private ReadOnly Property RemindersExist As Boolean Implements IRemindersExist.RemindersExist
            Get
                ' The query matches reminders of one fixed reminder type that are not complete and
                ' whose ObjectId equals this Id; the result is cached until ResetExistStatus
                ' clears it.
                If Not ReadProperty(_RemindersExistsProperty).HasValue Then
                    LoadProperty(_RemindersExistsProperty, ScalarCommand.RecordExists( _
                        String.Format("SELECT NULL FROM {0}
                                                                                             WHERE ({1} = 9)
                                                                                             AND ({2} = 0) 
                                                                                             AND {3} = @Id", "[cm].[Reminder]", "ReminderTypeId", "IsComplete", "ObjectId"),
                        "@Id", Id))
                End If

                Return GetProperty(_RemindersExistsProperty).GetValueOrDefault
            End Get
        End Property

        Private Sub ResetExistStatus() Implements IRemindersExist.ResetExistStatus
            LoadProperty(_RemindersExistsProperty, Nothing)
        End Sub

#End Region


#End Region

#End Region

#Region " Authorisation Rules "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Example: with automatic numbering configured and IsAutomatic true, writing Code is
            ' refused; once IsAutomatic is cleared, the call falls through to the base check.
            ' IsAutomatic itself is refused whenever automatic numbering is not configured for
            ' this type.
            If propertyName.Equals("Code") AndAlso IsAutomatic Then
                Return False
            ElseIf propertyName.Equals("IsAutomatic") AndAlso Not UseAutomaticNumbering Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Rules are attached per property and run when that property changes through
            ' SetProperty or when rules are checked explicitly.
            With ValidationRules
                ' Passes the table, the Code column and the InsuranceId key column to the shared
                ' duplicate rule for Code, at priority 0.
                .AddRule(Of Object, CommonRules.NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed,
                                                                 New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[Insurance]", "Code", "InsuranceId", Nothing), 0)
                .AddRule(Of Insurance)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
                .AddRule(Of Insurance)(AddressOf ValidInsuranceType, _InsuranceTypeProperty)
                .AddRule(Of Insurance)(AddressOf ValidInsuranceSupplier, _InsuranceSupplierProperty)
                .AddRule(Of Insurance)(AddressOf ValidPolicyExpiryDate, _PolicyExpiryDateProperty)

                ' Declares PolicyExpiryDate as dependent on PolicyStartDate, so moving the start
                ' date re-runs the expiry rule without the user touching the expiry.
                .AddDependentProperty(_PolicyStartDateProperty, _PolicyExpiryDateProperty)

            End With
        End Sub

        Private Shared Function IsAutomaticUpdated(target As Insurance, e As Csla.Validation.RuleArgs) As Boolean
            ' The rule acts only when RuleState is UnModified; in every other state it returns
            ' immediately without changing Code.
            If Not target.RuleState = ValidationRuleState.UnModified Then
                Return True
            End If

            ' Only new objects have Code adjusted, because an existing record's code is already
            ' stored. Switching IsAutomatic on puts in the placeholder; switching it off clears
            ' Code only if it still holds the placeholder, so a code the user typed is kept.
            If target.IsNew Then
                If target.IsAutomatic Then
                    target.LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
                ElseIf target.Code.Equals(TransactionAutoNumber.GetDefaultText) Then
                    target.LoadProperty(_CodeProperty, String.Empty)
                End If

                ' Code was changed with LoadProperty, which runs no rules, so Code's rules are
                ' re-checked explicitly here.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _CodeProperty)
            End If

            ' The rule never reports a broken rule; it exists only to keep Code in step with
            ' IsAutomatic.
            Return True
        End Function

        Private Shared Function ValidInsuranceType(target As Insurance, e As Csla.Validation.RuleArgs) As Boolean
            ' A detail Id of zero or less is treated as no type chosen and passes. Otherwise the
            ' type must both exist and be active, and each case sets its own message.
            If target.InsuranceTypeDetails.Id > 0 Then
                If Not target.InsuranceTypeDetails.IsValid Then
                    e.Description = "Insurance type does not exist"
                    Return False
                ElseIf Not target.InsuranceTypeDetails.Active Then
                    e.Description = "Insurance type must be active"
                    Return False
                End If
            End If
            Return True
        End Function

        Private Shared Function ValidInsuranceSupplier(target As Insurance, e As Csla.Validation.RuleArgs) As Boolean
            ' Works like ValidInsuranceType: a supplier is only checked when the looked-up detail
            ' has an Id above zero.
            If target.InsuranceSupplierDetails.Id > 0 Then
                If Not target.InsuranceSupplierDetails.IsValid Then
                    e.Description = "Insurance supplier does not exist"
                    Return False
                ElseIf Not target.InsuranceSupplierDetails.Active Then
                    e.Description = "Insurance supplier must be active"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' validation which ensures that the expiry date cannpot be less than the policy start date
        ''' </summary>
        Private Shared Function ValidPolicyExpiryDate(target As Insurance, e As Csla.Validation.RuleArgs) As Boolean
            ' The comparison is strict, so an expiry on the same day as the start passes and an
            ' expiry one day earlier fails.
            If target.PolicyExpiryDate IsNot Nothing Then
                If target.PolicyExpiryDate < target.PolicyStartDate Then
                    e.Description = "Policy expiry date must be later than or equal to the policy start date or blank"
                    Return False
                End If
            End If

            Return True

        End Function

#End Region

#Region " Factory Methods "

#Region " Constructors "

        ''' <summary>
        ''' The private constructor means instances come only through the data portal and factory
        ''' methods.
        ''' </summary>
        Private Sub New()
            ' Require use of Factory Methods
        End Sub

#End Region
        Public Shared Overloads Function GetObject(code As String) As Insurance
            ' Looks up the id by Code in a parameterised query and then loads the full object
            ' through the id-based GetObject. When no row matches, the result is Nothing and
            ' DoesNotExistException is thrown.
            Dim insuranceId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "InsuranceId", "[fa].[Insurance]", "Code"),
                "@Code", code)

            If insuranceId.HasValue Then
                Return GetObject(insuranceId.Value)
            Else
                Throw New DoesNotExistException(GetType(Insurance))
            End If
        End Function

#End Region

#Region " Data Access "

#Region " Create "

        Protected Overrides Sub DataPortal_Create()
            ' The id from GetNextId is only provisional; it is used to load the empty fixed-asset
            ' list and is replaced by the merge procedure's output on insert.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_PolicyStartDateProperty, Date.Today)
            LoadProperty(_InsuredAtFairMarketValueProperty, True)
            LoadProperty(_InsuranceFixedAssetsProperty, InsuranceFixedAssetList.GetList(Id))

            ' With automatic numbering configured, a new record starts with the placeholder code
            ' and IsAutomatic on, which makes Code read-only until the user turns IsAutomatic off.
            If UseAutomaticNumbering Then
                LoadProperty(_CodeProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' The base call comes after the defaults, so it sees the fully initialised object.
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Loads one insurance row by id and throws DoesNotExistException when the row is missing,
        ''' then loads the fixed-asset list for that id.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Insurance, Integer))


            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = _
                        String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[fa].[Insurance]", "InsuranceId")
                    ' The id is sent as a parameter; only fixed table and column names are
                    ' formatted into the text.
                    command.Parameters.AddWithValue("@Id", criteria.Value)

                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader)

                        With reader
                            If Not .Read Then
                                Throw New DoesNotExistException(GetType(Insurance))
                            End If

                            LoadProperty(_IdProperty, .GetInteger("InsuranceId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            ' IsAutomatic comes from the current configuration, not from the row.
                            ' So with automatic numbering configured, an existing record's Code is
                            ' read-only, and DoInsertUpdate draws no new number because IsNew is
                            ' false.
                            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_InsuranceTypeProperty, .GetInteger("InsuranceTypeId"))
                            LoadProperty(_PolicyNumberProperty, .GetString("PolicyNumber"))
                            LoadProperty(_PolicyStartDateProperty, .GetDateTime("PolicyStartDate"))
                            ' A null database value stays Nothing, which keeps the meaning of "no
                            ' expiry".
                            LoadProperty(_PolicyExpiryDateProperty, .GetNullableDateTime("PolicyExpiryDate"))
                            LoadProperty(_AnnualPremiumProperty, .GetDecimal("AnnualPremium"))
                            LoadProperty(_InsuredAmountProperty, .GetDecimal("InsuredAmount"))
                            LoadProperty(_ReplacementCostProperty, .GetDecimal("ReplacementCost"))
                            LoadProperty(_InsuredAtFairMarketValueProperty, .GetBoolean("InsuredAtFairMarketValue"))
                            LoadProperty(_InsuranceSupplierProperty, .GetInteger("InsuranceSupplierId"))

                            'audit data
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                        End With  'reader
                    End Using  'reader
                End Using  'command
                'insurance objects
                LoadProperty(_InsuranceFixedAssetsProperty, InsuranceFixedAssetList.GetList(Id))
            End Using  'ctx

        End Sub

#End Region

#Region " Insert "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate. The attribute runs the method inside a
        ''' TransactionScope, so database work on connections opened within it commits or rolls back
        ''' as one.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Update "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Delete "

        ''' <summary>
        ''' Deletes by id through a stored procedure inside a TransactionScope; the delete log entry
        ''' is written before the procedure runs.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Insurance, Integer))


            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using command As SqlCommand = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[fa].[deleteInsurance]"

                    With command
                        .Parameters.AddWithValue("@InsuranceId", criteria.Value)

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

#End Region

#Region "DoInsertUpdate"

        ''' <summary>
        ''' Saves the parent row through one merge procedure for both insert and update, reads back
        ''' the id and timestamp it returns, fills the audit fields, saves the children and writes a
        ''' log entry.
        ''' </summary>
        Private Sub DoInsertUpdate()


            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Only an existing record being saved as inactive is checked, and the check runs
                ' before anything is written.
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(Insurance), Id, True)
                End If

                ' define command
                Using command As SqlCommand = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[fa].[mergeInsurance]"

                    With command

                        'parameters
                        Dim paramID As SqlParameter = .Parameters.AddWithValue("@InsuranceId", Id)
                        paramID.Direction = ParameterDirection.InputOutput
                        ' The local time is sent in, but the value the procedure hands back
                        ' becomes the audit timestamp.
                        Dim paramLastModifiedDate As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now())
                        paramLastModifiedDate.Direction = ParameterDirection.InputOutput

                        'auto generate
                        If IsAutomatic AndAlso IsNew Then LoadProperty(_CodeProperty, TransactionAutoNumber.GetNext(Me.GetType))

                        With .Parameters
                            .AddWithValue("@Code", Code)
                            .AddWithValue("@Description", Description)
                            .AddWithValue("@ExtendedDescription", ExtendedDescription)
                            .AddWithValue("@IsActive", Active)
                            .AddWithValue("@InsuranceTypeId", InsuranceType)
                            .AddWithValue("@Remarks", Remarks)
                            .AddWithValue("@PolicyNumber", PolicyNumber)
                            .AddWithValue("@PolicyStartDate", PolicyStartDate)
                            ' When there is no expiry, no @PolicyExpiryDate parameter is sent, so
                            ' the procedure must supply its own default for it.
                            If PolicyExpiryDate.HasValue Then
                                .AddWithValue("@PolicyExpiryDate", PolicyExpiryDate.Value)
                            End If
                            .AddWithValue("@AnnualPremium", AnnualPremium)
                            .AddWithValue("@InsuredAmount", InsuredAmount)
                            .AddWithValue("@ReplacementCost", ReplacementCost)
                            .AddWithValue("@InsuredAtFairMarketValue", InsuredAtFairMarketValue)
                            .AddWithValue("@InsuranceSupplierId", InsuranceSupplier)

                            'audit data
                            .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                        End With  'parameters

                        ' run command
                        command.ExecuteNonQuery()

                        'get optput parameter values
                        LoadProperty(_IdProperty, CInt(paramID.Value))


                        'audit data
                        _LastModifiedDateTime = CDate(paramLastModifiedDate.Value)
                        _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        ' IsNew is still true inside the data portal method, which is why the
                        ' creation audit is copied here and the log entry below can tell an insert
                        ' from an update.
                        If IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If

                        'update child objects
                        FieldManager.UpdateChildren(Me)

                        ' The log entry is recorded under the final id, as Insert when IsNew is
                        ' true and as Update otherwise.
                        ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))



                    End With  'command
                End Using  'command
            End Using  'ctx


        End Sub
#End Region

#End Region
    End Class

End Namespace
