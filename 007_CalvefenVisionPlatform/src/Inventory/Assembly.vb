' Defines a CSLA business object for a versioned assembly of an inventory product: its manufacture
' flags, lead time, batch entry mode and a lazily loaded component list, plus document, picture,
' activity and case-file lists keyed to the product rather than the assembly. Setting a property
' runs CSLA validation rules. Dependencies between rules mean that changes to components,
' manufacture flags or batch settings re-run the product and component checks. A version number
' that is not whole marks a locked copy made by NewMinorVersion. Save first looks for a stored row
' with the same content hash. Fetch reads the [ic].[Assembly] row and its components, while insert
' and update share one merge routine inside a transaction scope.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.ContactManagement
Imports Calvefen.Vision.Platform.Extensions
Imports CN = Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Csla.Serialization

Namespace Inventory

    ''' <summary>
    ''' Serializable so the data portal and the object cloner can copy it. The interfaces expose
    ''' locking, clone-as-new, attachment lists and the notes and reminders existence flags.
    ''' </summary>
    <Serializable()> _
    Public Class Assembly
        Inherits Core.CalvefenBusinessBase(Of Assembly)
        Implements ILockableObject, ICloneAsNew, IDocumentStoreList, IPictureList, IActivityStoreList, ICaseFileStoreList, INotesExist, IRemindersExist

#Region " Properties "

#Region " Metadata "

#Region " Base Properties "

        ''' <summary>
        ''' Set only through LoadProperty: by GetNextId on create or clone, from the fetched row, or
        ''' from the merge procedure's output parameter after a save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements ILockableObject.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Keys the cached product details that many derived properties read. CanWriteProperty
        ''' freezes it once the object is no longer new.
        ''' </summary>
        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        <Required()> _
        Public Property ProductId() As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_ProductIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Whole numbers mark ordinary versions. NewMinorVersion sets a value just above the latest
        ''' version, and CanWriteProperty treats any fractional value as a locked copy.
        ''' </summary>
        Private Shared ReadOnly _VersionProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Version)
        Public ReadOnly Property Version() As Decimal
            Get
                Return GetProperty(_VersionProperty)
            End Get
        End Property

        ''' <summary>
        ''' When true, Save writes directly. When false, Save first searches for a stored row with
        ''' the same content hash.
        ''' </summary>
        Private Shared ReadOnly _CurrentVersionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CurrentVersion)
        Public ReadOnly Property CurrentVersion() As Boolean
            Get
                Return GetProperty(_CurrentVersionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Sent to the merge procedure and included in the content hash, so changing it gives a
        ''' non-current version a different hash.
        ''' </summary>
        Private Shared ReadOnly _LeadTimeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LeadTime)
        <PositiveRange()> _
        Public Property LeadTime() As Decimal
            Get
                Return GetProperty(_LeadTimeProperty)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_LeadTimeProperty, Value)
            End Set
        End Property


        ''' <summary>
        ''' Loaded by assembly Id on first read when no value is held. New objects receive an empty
        ''' list in DataPortal_Create, so no fetch happens for them.
        ''' </summary>
        Private Shared ReadOnly _ComponentProperty As PropertyInfo(Of AssemblyComponentList) = RegisterProperty(Of AssemblyComponentList)(Function(c) c.Components)
        Public ReadOnly Property Components() As AssemblyComponentList
            Get
                If (Not FieldManager.FieldExists(_ComponentProperty)) Then
                    LoadProperty(_ComponentProperty, AssemblyComponentList.GetList(Me.Id))
                End If
                Return GetProperty(_ComponentProperty)
            End Get
        End Property

        Public ReadOnly Property EstimatedCost() As Decimal
            Get
                If Me.ProductDetails.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
                    Return Math.Round(Me.ProductDetails.StandardCost, 4, MidpointRounding.AwayFromZero)
                End If
                Return Math.Round(Me.Components.Sum(Function(obj) obj.Cost), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property


        ''' <summary>
        ''' Persisted in the CanManufactureOnTheFly column. Two rules are attached to it: the
        ''' by-product check in CheckManufactureStatus and the setup and teardown cost check.
        ''' </summary>
        Private Shared ReadOnly _CanManufactureOnDemandProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnDemand)
        Public Property CanManufactureOnDemand() As Boolean
            Get
                Return GetProperty(_CanManufactureOnDemandProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CanManufactureOnDemandProperty, Value)
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes pass straight through to CanManufactureOnDemand, so both names share
        ''' one stored field.
        ''' </summary>
        <Obsolete("Use CanManufactureOnDemand instead")> _
        Public Property CanManufactureOnTheFly() As Boolean
            Get
                Return Me.CanManufactureOnDemand
            End Get
            Set(ByVal Value As Boolean)
                Me.CanManufactureOnDemand = Value
            End Set
        End Property

        ''' <summary>
        ''' A change here also re-runs the rules registered on CanManufactureOnDemand, through the
        ''' dependency added in AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _CanManufactureOnDeliveryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnDelivery)
        Public Property CanManufactureOnDelivery() As Boolean
            Get
                Return GetProperty(_CanManufactureOnDeliveryProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CanManufactureOnDeliveryProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to true on create. CheckExplodableStatus rejects true when this product appears
        ''' with a negative quantity in another product's current-version assembly.
        ''' </summary>
        Private Shared ReadOnly _IsExplodableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsExplodable)
        Public Property IsExplodable() As Boolean
            Get
                Return GetProperty(_IsExplodableProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IsExplodableProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to true on create and is set back to true on every copy produced by
        ''' NewMinorVersion.
        ''' </summary>
        Private Shared ReadOnly _CanManufactureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufacture)
        Public Property CanManufacture() As Boolean
            Get
                Return GetProperty(_CanManufactureProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_CanManufactureProperty, Value)
            End Set
        End Property


        ''' <summary>
        ''' Not stored on the object. Each read goes to the shared detail cache keyed by ProductId,
        ''' so it follows a ProductId change immediately.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.ProductId)
            End Get
        End Property

        ''' <summary>
        ''' The lock description comes from the product record, not from any assembly field.
        ''' </summary>
        Public ReadOnly Property Description() As String Implements ILockableObject.Description
            Get
                Return Me.ProductDetails.Description
            End Get
        End Property

        Private Shared ReadOnly _ShowComponentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowComponents)
        Public Property ShowComponents() As Boolean
            Get
                Return GetProperty(_ShowComponentsProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_ShowComponentsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Attachment lists are keyed by the product's Id and the Product type, so every version of
        ''' the assembly sees the same list. The list is fetched on first read and held afterwards.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(c As Assembly) c.Documents, "Documents")
        Public ReadOnly Property Documents() As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Me.ProductDetails.Id, GetType(Product)))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property


        ''' <summary>
        ''' Same product-keyed, load-once pattern as Documents.
        ''' </summary>
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureList) = RegisterProperty(Of PictureList)(Function(c As Assembly) c.Pictures, "Pictures")
        Public ReadOnly Property Pictures() As PictureList Implements IPictureList.Pictures
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    LoadProperty(_PicturesProperty, PictureList.GetList(Me.ProductDetails.Id, GetType(Product)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property


        ''' <summary>
        ''' Unlike Documents and Pictures, later reads call RefreshList, so each access after the
        ''' first reloads the product's activities.
        ''' </summary>
        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(Function(c As Assembly) c.Activities, "Activities")
        Public ReadOnly Property Activities() As ActivityStoreList Implements IActivityStoreList.Activities
            Get
                If Not FieldManager.FieldExists(_ActivitiesProperty) Then
                    LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Me.ProductDetails.Id, GetType(Product)))
                Else
                    GetProperty(_ActivitiesProperty).RefreshList(Me.ProductDetails.Id, GetType(Product))
                End If
                Return GetProperty(_ActivitiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not read from the database: both DataPortal_Create and DataPortal_Fetch set it to
        ''' Single, and CanWriteProperty always allows writing it.
        ''' </summary>
        Private Shared ReadOnly _QuantityEntryModeProperty As PropertyInfo(Of EntryMode) = RegisterProperty(Of EntryMode)(Function(c As Assembly) c.QuantityEntryMode, "QuantityEntryMode")
        Public Property QuantityEntryMode() As EntryMode
            Get
                Return GetProperty(_QuantityEntryModeProperty)
            End Get
            Set(ByVal Value As EntryMode)
                SetProperty(_QuantityEntryModeProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The getter reports 1 unless the mode is Batch, but the stored value survives mode
        ''' changes, and AdjustBatchQuantities reads it directly. The setter keeps only the
        ''' magnitude, so -5 is stored as 5.
        ''' </summary>
        Private Shared ReadOnly _BatchQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As Assembly) c.BatchQuantity, "BatchQuantity")
        Public Property BatchQuantity() As Decimal
            Get
                Return If(Me.QuantityEntryMode = EntryMode.Batch, GetProperty(_BatchQuantityProperty), 1D)
            End Get
            Set(ByVal Value As Decimal)
                SetProperty(_BatchQuantityProperty, Math.Abs(Value))
            End Set
        End Property

        ''' <summary>
        ''' Refreshes on every read after the first, like Activities.
        ''' </summary>
        Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(Function(c As Assembly) c.CaseFiles, "CaseFiles")
        Public ReadOnly Property CaseFiles() As CaseFileStoreList Implements ICaseFileStoreList.CaseFiles
            Get
                If Not FieldManager.FieldExists(_CaseFilesProperty) Then
                    LoadProperty(_CaseFilesProperty, CaseFileStoreList.GetList(Me.ProductDetails.Id, GetType(Product)))
                Else
                    GetProperty(_CaseFilesProperty).RefreshList(Me.ProductDetails.Id, GetType(Product))
                End If
                Return GetProperty(_CaseFilesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Cached answer, used only while the full Documents list has not been loaded.
        ''' </summary>
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Assembly) c.DocumentsExist, "DocumentsExist")
        ''' <summary>
        ''' Avoids fetching the whole list. If Documents is already held, that list answers.
        ''' Otherwise one existence query runs and its result is cached for later reads. Once the
        ''' list is loaded, it takes precedence over the cached flag.
        ''' </summary>
        Public ReadOnly Property DocumentsExist() As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    Return Me.Documents?.Any()
                Else
                    If Not FieldManager.FieldExists(_DocumentsExistProperty) Then
                        LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Me.ProductDetails.Id, GetType(Product)))
                    End If
                    Return ReadProperty(_DocumentsExistProperty)
                End If
            End Get
        End Property
        Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Assembly) c.ActivitiesExist, "ActivitiesExist")
        ''' <summary>
        ''' Same pattern as DocumentsExist. Because the Activities getter refreshes a loaded list,
        ''' this branch reloads activities on every call once they are held.
        ''' </summary>
        Public ReadOnly Property ActivitiesExist() As Boolean Implements IActivityStoreList.ActivitiesExist
            Get
                If FieldManager.FieldExists(_ActivitiesProperty) Then
                    Return Me.Activities?.Any()
                Else
                    If Not FieldManager.FieldExists(_ActivitiesExistProperty) Then
                        LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Me.ProductDetails.Id, GetType(Product)))
                    End If
                    Return ReadProperty(_ActivitiesExistProperty)
                End If
            End Get
        End Property
        Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Assembly) c.CaseFilesExist, "CaseFilesExist")
        ''' <summary>
        ''' Same pattern as DocumentsExist. A loaded CaseFiles list is refreshed by its getter on
        ''' each call here.
        ''' </summary>
        Public ReadOnly Property CaseFilesExist() As Boolean Implements ICaseFileStoreList.CaseFilesExist
            Get
                If FieldManager.FieldExists(_CaseFilesProperty) Then
                    Return Me.CaseFiles?.Any()
                Else
                    If Not FieldManager.FieldExists(_CaseFilesExistProperty) Then
                        LoadProperty(_CaseFilesExistProperty, CaseFileStoreList.Exists(Me.ProductDetails.Id, GetType(Product)))
                    End If
                    Return ReadProperty(_CaseFilesExistProperty)
                End If
            End Get
        End Property
        Private Shared ReadOnly _PicturesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As Assembly) c.PicturesExist, "PicturesExist")
        ''' <summary>
        ''' Same pattern as DocumentsExist. A loaded Pictures list is not refreshed, so the answer
        ''' reflects the list as first fetched plus local edits.
        ''' </summary>
        Public ReadOnly Property PicturesExist() As Boolean Implements IPictureList.PicturesExist
            Get
                If FieldManager.FieldExists(_PicturesProperty) Then
                    Return Me.Pictures?.Any()
                Else
                    If Not FieldManager.FieldExists(_PicturesExistProperty) Then
                        LoadProperty(_PicturesExistProperty, PictureList.Exists(Me.ProductDetails.Id, GetType(Product)))
                    End If
                    Return ReadProperty(_PicturesExistProperty)
                End If
            End Get
        End Property
#End Region

#End Region

#Region " Authorisation and Other "

#Region " Options "
        ''' <summary>
        ''' In Single mode, component quantities are per unit. In Batch mode they are entered for
        ''' BatchQuantity units, and AdjustBatchQuantities rescales them when the mode switches.
        ''' </summary>
        Public Enum EntryMode
            [Single] = 1
            Batch = 2
        End Enum

#End Region

#End Region

#End Region

#Region " Methods "

#Region " Helper Properties "

        ''' <summary>
        ''' Read-only pass-through to a shared default. CanWriteProperty also reports it as not
        ''' writable.
        ''' </summary>
        Public ReadOnly Property DefaultCostingLocation As Integer
            Get
                Return Defaults.MF.DefaultCostingLocation
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Current versions are saved normally. For a non-current version, the content hash is
        ''' computed and [ic].[Assembly] is searched for a row of the same product with that hash.
        ''' On a match, the stored row is returned as an unchanged object instead of being written
        ''' again.
        ''' </summary>
        Public Overrides Function Save() As Assembly
            'rules are going to change when items are no longer in the current version.  we need and want to check what values have changed
            If Me.CurrentVersion Then
                ' Current versions skip the hash lookup entirely.
                GoTo vernoChange
            End If

            'once not in current version - we check for any changes
            Dim assemblyId As Integer = ScalarCommand.Execute(Of Integer)(String.Format("SELECT {0} FROM {1} WHERE VersionHash = @VersionHash AND ProductId = @ProductId", "AssemblyId", "[ic].[Assembly]"), New Dictionary(Of String, Object) From {{"@VersionHash", GetComputedHash()}, {"@ProductId", ProductId}})
            ' The scalar is read into an Integer, and comparing an Integer to Nothing means
            ' comparing it to 0, so this branch covers the case where no stored row matched.
            If assemblyId = Nothing Then
                GoTo vernoChange
            End If

            'existing data version record
            Dim assemblyTemp As Assembly = NewMinorVersion(assemblyId)
            ' NewMinorVersion gives the copy a fresh Id. Reloading the matched Id points the
            ' returned object back at the stored row.
            assemblyTemp.LoadProperty(_IdProperty, assemblyId)

            ' Marking each component old, and then the parent, makes a later save of the returned
            ' object update the stored rows instead of inserting them.
            assemblyTemp.Components.Cast(Of AssemblyComponent)().ToList.ForEach(Sub(obj)
                                                                                     obj.MarkAsOld()
                                                                                 End Sub)
            assemblyTemp.MarkOld()

            ' No database write happens on this path. The caller receives an object representing
            ' the existing matching version.
            Return assemblyTemp
' Ordinary save path, taken by current versions and by non-current versions with no stored match.
vernoChange:
            Return MyBase.Save()
        End Function

        ''' <summary>
        ''' Produces the value stored as VersionHash by DoInsertUpdate and searched for by Save.
        ''' Equal settings and components therefore give an equal hash.
        ''' </summary>
        Private Function GetComputedHash() As String
            'build comparison string
            Dim vars As New StringBuilder
            ' The header line holds the assembly's own settings. The product, the flags and
            ' LeadTime all affect the hash.
            vars.AppendLine($"{ProductId},{CanManufacture},{CanManufactureOnDelivery},{CanManufactureOnDemand},{ShowComponents},{IsExplodable},{LeadTime}")
            ' Components are ordered by LineNo before being appended, so the hash ignores list
            ' order but changes when line numbers change.
            Components.Cast(Of AssemblyComponent)().OrderBy(Function(obj) obj.LineNo).ToList.ForEach(Sub(obj)
                                                                                                         vars.AppendLine($"{obj.ProductId},{obj.Quantity},{obj.WastagePercentage}{obj.UnitOfMeasure}")
                                                                                                     End Sub)

            ' The text is encoded as UTF-16 (Encoding.Unicode), hashed with SHA-256 and returned
            ' as Base64.
            Return Convert.ToBase64String(SHA256.Create().ComputeHash(Text.Encoding.Unicode.GetBytes(vars.ToString())))
        End Function

        ''' <summary>
        ''' The checks run in order and the first match decides. QuantityEntryMode and BatchQuantity
        ''' are settled before the version lock, so they stay editable on locked copies.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_QuantityEntryModeProperty.Name) Then
                Return True
            End If
            If propertyName.Equals(_BatchQuantityProperty.Name) Then
                ' Writable only in Batch mode, and only while the reported value is still 1.
                Return Me.QuantityEntryMode = EntryMode.Batch AndAlso Me.BatchQuantity = 1
            End If
            ' ProductId is fixed once the object has been fetched or saved.
            If Not Me.IsNew AndAlso propertyName.Equals(_ProductIdProperty.Name) Then
                Return False
            End If
            ' A fractional version marks a locked copy. Version 2.0000000001 has Floor 2 and
            ' Ceiling 3, so every property except Components is refused. For Version 2, Floor and
            ' Ceiling are both 2 and the checks continue.
            If Not propertyName.Equals(_ComponentProperty.Name) AndAlso Math.Floor(Version) <> Math.Ceiling(Version) Then
                Return False
            End If
            If propertyName.Equals("DefaultCostingLocation") Then
                Return False
            End If
            ' Anything not settled above falls through to the base class's authorisation.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Validation Rules "

        ''' <summary>
        ''' Registers the rules and the dependencies between them. A dependency makes a change to
        ''' the first property also re-run the rules of the second.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added before this class's own rules.
            MyBase.AddBusinessRules()

            'Assembly Id
            ValidationRules.AddRule(Of Assembly)(AddressOf ValidAssembly, _ProductIdProperty)

            'BR036 - Can only be explodable when no products that are used as by-products on a current version assembly.
            ValidationRules.AddRule(Of Assembly)(AddressOf CheckExplodableStatus, _IsExplodableProperty)

            'Assembly Details
            ValidationRules.AddRule(Of Assembly)(AddressOf CheckManufactureStatus, _CanManufactureOnDemandProperty)
            ' A change to CanManufactureOnDelivery re-runs both rules on CanManufactureOnDemand:
            ' CheckManufactureStatus and CheckSetupTearDownCosts.
            ValidationRules.AddDependentProperty(_CanManufactureOnDeliveryProperty, _CanManufactureOnDemandProperty)

            ' ValidComponents is attached to ProductId, so it runs with ValidAssembly whenever the
            ' product rules are checked.
            ValidationRules.AddRule(Of Assembly)(AddressOf ValidComponents, _ProductIdProperty)
            ' Any Components change, including those raised by OnChildChanged, re-runs the
            ' ProductId rules: ValidAssembly and ValidComponents.
            ValidationRules.AddDependentProperty(_ComponentProperty, _ProductIdProperty)

            'Set Quantities
            ValidationRules.AddRule(Of Assembly)(AddressOf ValidBatchQuantity, _BatchQuantityProperty)

            ' AdjustBatchQuantities always returns true. It is registered as a rule so that it
            ' runs when the entry mode changes.
            ValidationRules.AddRule(Of Assembly)(AddressOf AdjustBatchQuantities, _QuantityEntryModeProperty)
            ' A change to BatchQuantity also re-runs AdjustBatchQuantities, which rescales the
            ' component quantities again using the new stored value.
            ValidationRules.AddDependentProperty(_BatchQuantityProperty, _QuantityEntryModeProperty)

            ' A second rule on CanManufactureOnDemand, checked together with
            ' CheckManufactureStatus.
            ValidationRules.AddRule(Of Assembly)(AddressOf CheckSetupTearDownCosts, _CanManufactureOnDemandProperty)
            ' A change to IsExplodable re-runs the ProductId rules.
            ValidationRules.AddDependentProperty(_IsExplodableProperty, _ProductIdProperty)
        End Sub

        ''' <summary>
        ''' Fails when on-demand manufacture is set and any component has a non-zero setup and
        ''' teardown cost.
        ''' </summary>
        Private Shared Function CheckSetupTearDownCosts(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.CanManufactureOnDemand AndAlso target.Components.Any(Function(obj) obj.SetupAndTeardownCost <> 0) Then
                e.Description = "Setup and teardown costs are not valid where the assembly is marked as 'Can manufacture on the fly'."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads through the getter, so outside Batch mode the value is 1 and the rule passes. In
        ''' Batch mode, a stored 0 fails.
        ''' </summary>
        Private Shared Function ValidBatchQuantity(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.BatchQuantity < 0.0001D Then
                e.Description = "The batch quantity must be greater than 0.0001"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Rescales component quantities when the mode changes. Entering Batch multiplies each
        ''' quantity by the stored batch quantity. Leaving Batch divides by that stored value unless
        ''' it is 1. With a batch quantity of 4, a component quantity of 2.5 becomes 10 in Batch
        ''' mode and returns to 2.5 when switching back to Single. ToList takes a snapshot before
        ''' the quantities are modified.
        ''' </summary>
        Private Shared Function AdjustBatchQuantities(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.QuantityEntryMode = EntryMode.Batch Then
                target.Components.ToList.ForEach(Sub(s As AssemblyComponent)
                                                     s.Quantity = (s.Quantity * target.BatchQuantity)
                                                 End Sub)
            ElseIf target.ReadProperty(_BatchQuantityProperty) <> 1 Then
                target.Components.ToList.ForEach(Sub(s As AssemblyComponent)
                                                     s.Quantity = DecimalExtensions.SafeDivide(s.Quantity, target.ReadProperty(_BatchQuantityProperty))
                                                 End Sub)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Checks run in order, and the first failure sets the description and stops.
        ''' </summary>
        Private Shared Function ValidAssembly(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'verify that the supplied ProductId is valid (i.e. exists and isn't generic)
            If Not CommonRules.ValidProduct(target, e) Then
                Return False
            End If

            'verify that no other assemblies with the same  Version 1 exist for the supplied product id
            If target.IsNew AndAlso target.Version = 1 AndAlso target.ProductDetails.IsAssembly Then
                e.Description = "There is already an assembly that exists for the selected product."
                Return False
            End If

            ' Cannot have components with the same Id as the assembly
            If target.IsNew AndAlso target.Components.Any(Function(obj) obj.ProductId = target.ProductId) Then
                e.Description = "You already have the selected assembly as a component in the component list."
                Return False
            End If

            ' A product tracked on stock-in cannot be built on demand. CheckManufactureStatus
            ' re-runs this rule whenever either manufacture flag changes.
            If target.ProductDetails.AllowTrackingOnStockIn AndAlso target.CanManufactureOnDemand Then
                e.Description = "You cannot set this assembly to 'Can manufacture on demand' as the associated product is tracked."
                Return False
            End If

            'Validate the assembly is a valid inventory item
            If Not CommonRules.ValidInventoryProduct(target, e) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' When either manufacture flag is checked, the ProductId rules run first, so the tracking
        ''' check in ValidAssembly sees the new flag value.
        ''' </summary>
        Private Shared Function CheckManufactureStatus(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'BR031 - Stock cannot be marked as manufacture re-handle if it is used as a by-product on a current version assembly.
            'BR034 - Can only be allowed to be marked as on the fly or on delivery if not used as a by-product in another assembly.
            If e.PropertyName.Equals(_CanManufactureOnDeliveryProperty.Name) OrElse e.PropertyName.Equals(_CanManufactureOnDemandProperty.Name) Then
                ' Re-checks product validity, including the tracked-product and on-demand
                ' combination.
                target.CheckRules(_ProductIdProperty)
            End If

            ' The by-product query only matters for the on-demand flag, and only when that flag is
            ' being set to true.
            If e.PropertyName.Equals(_CanManufactureOnDemandProperty.Name) Then
                If target.CanManufactureOnDemand Then
                    ' Looks for a component row for this product with a negative quantity, which
                    ' the rule comments call a by-product, inside a current-version assembly
                    ' belonging to a different product. Any hit blocks on-demand manufacture.
                    ' Table and column names are formatted into the SQL text, while the values are
                    ' passed as parameters.
                    If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} AC 
                                        INNER JOIN {1} A ON A.{2} = AC.{3}
                                        WHERE AC.{4} = @ProductId AND 
                                              AC.{5} < 0 AND 
                                              A.{6} <> @ParentProductId AND
                                              A.{7} = @CurrentVersion",
                                                                "[ic].[AssemblyComponent]",
                                                                "[ic].[Assembly]", "AssemblyId", "AssemblyId",
                                                                "ProductId", "Quantity",
                                                                "ProductId", "CurrentVersion"), New Dictionary(Of String, Object) From {{"@ProductId", target.ProductId}, {"@ParentProductId", target.ProductId}, {"@CurrentVersion", True}}) Then
                        e.Description = "Item cannot be manufactured on demand when used as a by-product on another assembly"
                        Return False
                    End If
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Same by-product query as CheckManufactureStatus. It runs only when IsExplodable is true,
        ''' so clearing the flag never fails.
        ''' </summary>
        Private Shared Function CheckExplodableStatus(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.IsExplodable Then
                If ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} AC 
                                        INNER JOIN {1} A ON A.{2} = AC.{3}
                                        WHERE AC.{4} = @ProductId AND 
                                              AC.{5} < 0 AND 
                                              A.{6} <> @ParentProductId AND
                                              A.{7} = @CurrentVersion",
                                                                "[ic].[AssemblyComponent]",
                                                                "[ic].[Assembly]", "AssemblyId", "AssemblyId",
                                                                "ProductId", "Quantity",
                                                                "ProductId", "CurrentVersion"), New Dictionary(Of String, Object) From {{"@ProductId", target.ProductId}, {"@ParentProductId", target.ProductId}, {"@CurrentVersion", True}}) Then
                    e.Description = "Item cannot be explodable when used as a by-product on another assembly"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Re-runs each component's product and quantity rules so that errors appear on the child
        ''' rows. The result is always true, so the assembly itself never fails this rule.
        ''' </summary>
        Private Shared Function ValidComponents(ByVal target As Assembly, ByVal e As Csla.Validation.RuleArgs) As Boolean
            For Each component As AssemblyComponent In target.Components
                component.CheckRules(AssemblyComponent._ProductIdProperty)
                component.CheckRules(AssemblyComponent._QuantityProperty)
            Next
            Return True
        End Function

#End Region

#Region " Data Access "

#Region " Object Creation "

        ''' <summary>
        ''' Turns edits to the component list or any component into a Components property change.
        ''' That change re-runs the ProductId rules through the dependency added in
        ''' AddBusinessRules.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' Skipped while the list's RaiseListChangedEvents is off, which NewMinorVersion sets
            ' on the source object during cloning.
            If Me.Components.RaiseListChangedEvents Then
                If TypeOf e.ChildObject Is AssemblyComponentList OrElse
                    TypeOf e.ChildObject Is AssemblyComponent Then
                    MyBase.PropertyHasChanged(_ComponentProperty.Name)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Private so that instances come only from the factory methods and the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fetches the source row, clones it as new, and then overrides the fields that identify a
        ''' minor copy. The result is new and non-current and carries a fractional version.
        ''' </summary>
        Public Shared Function NewMinorVersion(AssemblyId As Integer) As Assembly
            Dim result As Assembly = GetObject(AssemblyId)

            ' Captured before cloning so the copy can be reloaded with the source product
            ' afterwards.
            Dim existingProductId As Integer = result.ProductId

            ' List change events are turned off on the source during the clone, so cloning does
            ' not raise component changes. The copy's list then has them turned back on.
            result.Components.RaiseListChangedEvents = False
            Dim assembly As Assembly = ObjectCloner.CloneAsNew(result)
            assembly.Components.RaiseListChangedEvents = True

            assembly.LoadProperty(_ProductIdProperty, existingProductId)
            ' Adding 1e-10 to the latest version gives a number just above it, such as
            ' 3.0000000001 from 3. CanWriteProperty reads that as locked. The sum is computed as
            ' Double and then loaded into the Decimal field.
            assembly.LoadProperty(_VersionProperty, Convert.ToDouble(assembly.ProductDetails.AssemblyDetails.GetLatestVersion()) + 0.0000000001)

            ' A minor copy is never the current version, so Save runs the hash lookup for it.
            assembly.LoadProperty(_CurrentVersionProperty, False)
            assembly.LoadProperty(_CanManufactureProperty, True)

            ' Re-checks the product and current-version rules on the finished copy.
            assembly.CheckRules(ValidationRuleState.OnFetch, _ProductIdProperty)
            assembly.CheckRules(ValidationRuleState.OnFetch, _CurrentVersionProperty)

            Return assembly
        End Function

        ''' <summary>
        ''' Finds the current-version row for a product. When no row is found, the nullable result
        ''' has no value and a DoesNotExistException is raised instead of a new object being
        ''' returned.
        ''' </summary>
        Public Shared Function GetAssemblyByProductId(productId As Integer) As Assembly
            Dim assemblyId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @productId AND {3} = 1", "AssemblyId", "[ic].[Assembly]", "ProductId", "CurrentVersion"), "@productId", productId)
            If assemblyId.HasValue Then
                Return GetObject(assemblyId.Value)
            Else
                Throw New DoesNotExistException(GetType(Assembly))
            End If
        End Function



        ''' <summary>
        ''' Defaults for a new assembly: a fresh Id, no product, version 1 and current,
        ''' manufacturable and explodable, Single entry mode and an empty component list.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ProductIdProperty, 0)
            LoadProperty(_CanManufactureProperty, True)
            LoadProperty(_CanManufactureOnDeliveryProperty, False)
            LoadProperty(_CanManufactureOnDemandProperty, False)
            LoadProperty(_IsExplodableProperty, True)
            LoadProperty(_CurrentVersionProperty, True)
            LoadProperty(_VersionProperty, Decimal.One)
            LoadProperty(_QuantityEntryModeProperty, EntryMode.Single)
            LoadProperty(_ComponentProperty, AssemblyComponentList.NewList())

            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Assembly, Integer))
            ' Uses the platform connection manager, so nested calls made during the fetch can
            ' share the same connection.
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @AssemblyId", "[ic].[Assembly]", "AssemblyId")
                    cm.Parameters.AddWithValue("@AssemblyId", criteria.Value)

                    ' ExtendedSafeDataReader supplies typed getters by column name.
                    Using drInfo As New ExtendedSafeDataReader(cm.ExecuteReader)
                        If drInfo.Read Then
                            With drInfo
                                LoadProperty(_IdProperty, .GetInteger("AssemblyId"))
                                LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
                                LoadProperty(_VersionProperty, .GetDecimal("Version"))
                                LoadProperty(_CurrentVersionProperty, .GetBoolean("CurrentVersion"))
                                LoadProperty(_LeadTimeProperty, .GetDecimal("LeadTime"))
                                LoadProperty(_CanManufactureProperty, .GetBoolean("CanManufacture"))
                                ' The on-demand flag is stored in the CanManufactureOnTheFly
                                ' column.
                                LoadProperty(_CanManufactureOnDemandProperty, .GetBoolean("CanManufactureOnTheFly"))
                                LoadProperty(_CanManufactureOnDeliveryProperty, .GetBoolean("CanManufactureOnDelivery"))
                                LoadProperty(_IsExplodableProperty, .GetBoolean("IsExplodable"))
                                LoadProperty(_ShowComponentsProperty, .GetBoolean("ShowComponents"))
                                ' Entry mode is not stored in the row, so every fetched object
                                ' starts in Single mode.
                                LoadProperty(_QuantityEntryModeProperty, EntryMode.Single)

                                ' The audit fields are set directly on the base class's backing
                                ' fields.
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                                ' Components are loaded during the fetch, so the lazy getter only
                                ' fetches for objects that were not loaded here.
                                LoadProperty(_ComponentProperty, AssemblyComponentList.GetList(Me.Id))

                                ' The product rules are run right after loading, so broken rules
                                ' show on a freshly fetched object.
                                CheckRules(ValidationRuleState.OnFetch, _ProductIdProperty)
                            End With
                        Else
                            ' When no row is found, the object falls back to the create defaults
                            ' and is marked new, so a later save inserts it.
                            DataPortal_Create()
                            LoadProperty(_ProductIdProperty, criteria.Value)
                            MarkNew()
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Save Object "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate and run inside a TransactionScope, so the merge,
        ''' the child saves and the log entry commit together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Delete Object "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Assembly, Integer))
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The log entry is written before the delete procedure runs, inside the
                ' transaction scope.
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Enumerations.ApplicationLogAction.Delete)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    ' The stored procedure performs the delete, and any related rows it handles
                    ' are outside this class.
                    cm.CommandText = "[ic].[deleteAssembly]"
                    cm.Parameters.AddWithValue("@AssemblyId", criteria.Value)
                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' One merge procedure serves both insert and update. The Id goes in and comes back as the
        ''' database key, and LastModifiedOn comes back as the stored timestamp.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm As SqlCommand = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[mergeAssembly]"
                    ' InputOutput lets the procedure return the key it assigned to a new row.
                    Dim pId As SqlParameter = cm.Parameters.AddWithValue("@AssemblyId", Me.Id)
                    pId.Direction = ParameterDirection.InputOutput
                    ' The local time is sent in, and the procedure's value replaces it after
                    ' execution.
                    Dim pLastModifiedOn As SqlParameter = cm.Parameters.AddWithValue("@LastModifiedOn", Now)
                    pLastModifiedOn.Direction = ParameterDirection.InputOutput

                    With cm.Parameters
                        .AddWithValue("@ProductId", Me.ProductId)
                        .AddWithValue("@CanManufacture", Me.CanManufacture)
                        .AddWithValue("@LeadTime", Me.LeadTime)
                        .AddWithValue("@EstimatedCost", Me.EstimatedCost)
                        .AddWithValue("@CanManufactureOnTheFly", Me.CanManufactureOnDemand())
                        .AddWithValue("@CanManufactureOnDelivery", Me.CanManufactureOnDelivery)
                        .AddWithValue("@IsExplodable", Me.IsExplodable)
                        .AddWithValue("@ShowComponents", Me.ShowComponents)

                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        .AddWithValue("@CurrentVersion", Me.CurrentVersion)
                        .AddWithValue("@Version", Me.Version())
                        ' Stores the same hash that Save searches for on non-current versions.
                        .AddWithValue("@VersionHash", GetComputedHash())
                    End With

                    cm.ExecuteNonQuery()

                    ' The Id assigned by the procedure is read back before any children are saved,
                    ' so children of a new object see its database key.
                    Me.LoadProperty(_IdProperty, DirectCast(pId.Value, Integer))
                    _LastModifiedDateTime = DirectCast(pLastModifiedOn.Value, Date)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                End Using
            End Using

            ' Each attachment list is saved only if it was loaded. The lists are keyed by
            ' ProductId and the Product type, matching how they are shared with the product.
            If FieldManager.FieldExists(_DocumentsProperty) Then
                DataPortal.UpdateChild(ReadProperty(_DocumentsProperty), Me.ProductId, GetType(Product))
            End If

            If FieldManager.FieldExists(_PicturesProperty) Then
                DataPortal.UpdateChild(ReadProperty(_PicturesProperty), Me.ProductId, GetType(Product))
            End If

            If FieldManager.FieldExists(_ActivitiesProperty) Then
                DataPortal.UpdateChild(ReadProperty(_ActivitiesProperty), Me.ProductId, GetType(Product))
            End If

            If FieldManager.FieldExists(_CaseFilesProperty) Then
                DataPortal.UpdateChild(ReadProperty(_CaseFilesProperty), Me.ProductId, GetType(Product))
            End If

            ' Saves the remaining child fields, such as Components, after the parent row exists.
            FieldManager.UpdateChildren(Me)

            ' IsNew is still true here when inserting, so the log records an insert rather than an
            ' update.
            Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(Me.IsNew, Enumerations.ApplicationLogAction.Insert, Enumerations.ApplicationLogAction.Update))
        End Sub

#End Region

#End Region

#Region " ICloneable "

        ''' <summary>
        ''' Resets identity so the copy saves as a new row: a fresh Id, ProductId 0, version 1,
        ''' current, and marked new.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ProductIdProperty, 0)
            LoadProperty(_CurrentVersionProperty, True)
            LoadProperty(_VersionProperty, Decimal.One)
            MarkNew()
        End Sub

#End Region

#Region " INotesExist implementation "

        ''' <summary>
        ''' A nullable cache, where Nothing means the query has not yet run.
        ''' </summary>
        Private Shared ReadOnly _NotesExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(C) C.NotesExist)

        ''' <summary>
        ''' Queries once for a non-null Notes value on the product row. The result is cached until
        ''' ResetExistsStatus clears it.
        ''' </summary>
        Private ReadOnly Property NotesExist As Boolean Implements INotesExist.NotesExist
            Get
                If Not ReadProperty(_NotesExistsProperty).HasValue Then
                    LoadProperty(_NotesExistsProperty,
                                 ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} 
                                                                                        WHERE {1} = @Id 
                                                                                        AND {2} IS NOT NULL", "[ic].[Product]", "ProductId", "Notes"), "@Id", Me.ProductDetails.Id))
                End If
                ' GetValueOrDefault turns the cached value into a plain Boolean for the interface.
                Return GetProperty(_NotesExistsProperty).GetValueOrDefault
            End Get
        End Property
        ''' <summary>
        ''' Clearing the cache to Nothing makes the next read query again.
        ''' </summary>
        Private Sub ResetExistsStatus() Implements INotesExist.ResetExistsStatus
            LoadProperty(_NotesExistsProperty, Nothing)
        End Sub

#End Region

#Region " IRemindersExist implementation "

        ''' <summary>
        ''' A nullable cache for reminders, following the same pattern as the notes flag.
        ''' </summary>
        Private Shared ReadOnly _RemindersExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(C) C.RemindersExist)

        ''' <summary>
        ''' Queries once for an incomplete reminder with ReminderTypeId 4 whose ObjectId is the
        ''' product's Id. The result is cached until ResetExistStatus clears it.
        ''' </summary>
        Private ReadOnly Property RemindersExist As Boolean Implements IRemindersExist.RemindersExist
            Get
                If Not ReadProperty(_RemindersExistsProperty).HasValue Then
                    LoadProperty(_RemindersExistsProperty,
                                 ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0}
                                                                                             WHERE ({1} = 4)
                                                                                             AND ({2} = 0) 
                                                                                             AND {3} = @Id", "[cm].[Reminder]", "ReminderTypeId", "IsComplete", "ObjectId"), "@Id", Me.ProductDetails.Id))
                End If
                Return GetProperty(_RemindersExistsProperty).GetValueOrDefault
            End Get
        End Property
        ''' <summary>
        ''' Clearing the cache to Nothing makes the next RemindersExist read query again.
        ''' </summary>
        Private Sub ResetExistStatus() Implements IRemindersExist.ResetExistStatus
            LoadProperty(_RemindersExistsProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
