' Models one combination of a structured product as a child object that may or may not yet exist
' as a real product row. Its code and descriptions are built by appending the combination's
' structure values to the root structured product's own code and descriptions, and validation
' rules rebuild them whenever an enforcement flag changes. On save, inserts and updates share one
' path that creates, deletes or updates the product through the CreateProduct, DeleteProduct and
' Created flags. A newly created product is also linked to its structures, gets copies of the
' parent's locations, prices, suppliers and units of measure, and is written to the change and
' application logs. The parent's settings are sent only for a new product or for one whose
' settings are not managed by the product itself.
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

    ''' <summary>
    ''' Held in a StructuredProductProductList whose RootParent is the StructuredProduct that
    ''' supplies the base code, descriptions, segments and product-wide settings. The Created flag,
    ''' not CSLA's IsNew, decides whether a product row exists, because Child_Create marks every new
    ''' instance old.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StructuredProductProduct
        Inherits CalvefenGeneralBusinessBase(Of StructuredProductProduct)

#Region " Business Methods "

#Region " Property Definitions "

        ''' <summary>
        ''' Holds a product id once Created is true; before that it holds whatever GetNextId
        ''' returned. The merge procedure replaces it with the stored id after a save.
        ''' </summary>
        Friend Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Checked for duplicates against the sibling rows by NoDuplicateCodesAllowed, and
        ''' regenerated by GenerateProductDetails while EnforceCodeStructure is set.
        ''' </summary>
        Friend Shared _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required()> _
        <StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required()> _
        <StringLength(75)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        <StringLength(100)> _
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' True once a product row exists: set on fetch and after a create, and cleared after a
        ''' delete. CanWriteProperty, IsValid, DoInsertUpdate and GenerateProductDetails all branch
        ''' on it.
        ''' </summary>
        Private Shared ReadOnly _CreatedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Created)
        Public ReadOnly Property Created() As Boolean
            Get
                Return GetProperty(_CreatedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Request to create the product on the next save; it is writable only while Created is
        ''' false and is reset to False once the insert has run.
        ''' </summary>
        Private Shared ReadOnly _CreateProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CreateProduct)
        Public Property CreateProduct() As Boolean
            Get
                Return GetProperty(_CreateProductProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CreateProductProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Request to delete the existing product on the next save; it is writable only when
        ''' Created is true and Product.CanDelete() allows it.
        ''' </summary>
        Private Shared ReadOnly _DeleteProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeleteProduct)
        Public Property DeleteProduct() As Boolean
            Get
                Return GetProperty(_DeleteProductProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_DeleteProductProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Structure values that define this combination, one looked up per segment by
        ''' StructureTypeId in GenerateProductDetails. New products pass them in, and fetched
        ''' products load them with a per-product query.
        ''' </summary>
        Private Shared ReadOnly _StructuresProperty As PropertyInfo(Of ReadOnlyCollection(Of StructureInfo)) = RegisterProperty(Of ReadOnlyCollection(Of StructureInfo))(Function(c) c.Structures)
        Public ReadOnly Property Structures() As ReadOnlyCollection(Of StructureInfo)
            Get
                Return GetProperty(_StructuresProperty)
            End Get
        End Property

        ''' <summary>
        ''' When set, Code is derived from the structure values and cannot be written directly; the
        ''' same holds for the two description flags below.
        ''' </summary>
        Private Shared ReadOnly _EnforceCodeStructureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceCodeStructure)
        Public Property EnforceCodeStructure() As Boolean
            Get
                Return GetProperty(_EnforceCodeStructureProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EnforceCodeStructureProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EnforceDescriptionStructureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceDescriptionStructure)
        Public Property EnforceDescriptionStructure() As Boolean
            Get
                Return GetProperty(_EnforceDescriptionStructureProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EnforceDescriptionStructureProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EnforceExtendedDescriptionStructureProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EnforceExtendedDescriptionStructure)
        Public Property EnforceExtendedDescriptionStructure() As Boolean
            Get
                Return GetProperty(_EnforceExtendedDescriptionStructureProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EnforceExtendedDescriptionStructureProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When true, saving an existing product sends DBNull or omits the parent-driven settings
        ''' parameters, and OverrideSettingsManagedByProduct is sent as False.
        ''' </summary>
        Private Shared ReadOnly _SettingsManagedByProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SettingsManagedByProduct)
        Public Property SettingsManagedByProduct() As Boolean
            Get
                Return GetProperty(_SettingsManagedByProductProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SettingsManagedByProductProperty, value)
            End Set
        End Property

#End Region

#Region " Property Validation Methods "

        ''' <summary>
        ''' Rebuilds Code, Description and ExtendedDescription from the parent's values plus one
        ''' entry per segment. Example: parent code "SHIRT", description "Shirt", segments with
        ''' separator "-" and structures coded "RED" and "L" described "Red" and "Large" give
        ''' "SHIRT-RED-L" and "Shirt Red Large".
        ''' </summary>
        Friend Sub GenerateProductDetails(ByVal Parent As StructuredProduct, ByVal GenerateNotCreatedOnly As Boolean)
            ' Nothing is derived when no field is enforced.
            If Not (EnforceCodeStructure OrElse EnforceDescriptionStructure OrElse EnforceExtendedDescriptionStructure) Then Exit Sub
            ' With GenerateNotCreatedOnly set, products that already exist keep their current
            ' text; UpdateCodeDescription passes False so existing rows are rebuilt too.
            If GenerateNotCreatedOnly AndAlso Created Then Exit Sub

            ' Each builder starts from the parent's value, so every segment is appended after it.
            Dim codeBuilder As New StringBuilder(Parent.Code)
            Dim desc As New StringBuilder(Parent.Description)
            Dim ext As New StringBuilder(Parent.ExtendedDescription)

            ' Segments are walked in the order of the parent's structure detail, which fixes the
            ' order of the parts in the result.
            For Each segment As ProductStructureSegmentDetailInfo In Parent.ProductStructureDetail.Segments
                ' First throws InvalidOperationException when no structure in Structures has the
                ' segment's structure type, so every segment needs a matching structure value.
                Dim [structure] As StructureInfo = Structures.First(Function(obj) obj.StructureTypeId = segment.StructureType.Id)

                If EnforceCodeStructure Then
                    ' The segment's own separator goes before each structure code, so the code has
                    ' no leading separator beyond what the segment defines.
                    codeBuilder.Append(segment.Separator).Append([structure].Code)
                End If

                If EnforceDescriptionStructure Then
                    ' Descriptions are always joined with a single space regardless of the segment
                    ' separator.
                    desc.Append(" "c).Append([structure].Description)
                End If

                If EnforceExtendedDescriptionStructure Then
                    ext.Append(" "c).Append([structure].ExtendedDescription)
                End If
            Next

            ' The value is loaded only when it differs, so an unchanged result does not rerun the
            ' rules.
            If EnforceCodeStructure AndAlso Not codeBuilder.ToString.Equals(Code) Then
                ' LoadProperty is used because CanWriteProperty denies writes to an enforced
                ' field; the code's rules are then run by hand so the length, required and
                ' duplicate checks still see the new value.
                LoadProperty(_CodeProperty, codeBuilder.ToString)
                CheckRules(_CodeProperty)
            End If

            If EnforceDescriptionStructure AndAlso Not desc.ToString.Equals(Description) Then
                LoadProperty(_DescriptionProperty, desc.ToString)
                CheckRules(_DescriptionProperty)
            End If

            ' TrimEnd removes the trailing space left when the last structure values have empty
            ' extended descriptions; Code and Description are compared without trimming.
            If EnforceExtendedDescriptionStructure Then
                Dim extended As String = ext.ToString.TrimEnd()
                If Not extended.Equals(ExtendedDescription) Then
                    LoadProperty(_ExtendedDescriptionProperty, extended)
                    CheckRules(_ExtendedDescriptionProperty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Lets other types in the assembly flag the row as changed through MarkDirty(True), whose
        ''' argument suppresses the change notification, so the next save reaches DoInsertUpdate.
        ''' </summary>
        Friend Sub MarkAsDirty()
            MarkDirty(True)
        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Checks run in order and the first match decides. A root parent that denies writing locks
        ''' every property, and the remaining checks tie each flag to the row's state.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' The root is asked with an empty name, which stands for its general write permission
            ' rather than any single property.
            If MyBase.Parent IsNot Nothing AndAlso _
                            DirectCast(MyBase.Parent, StructuredProductProductList).RootParent IsNot Nothing AndAlso _
                            Not DirectCast(MyBase.Parent, StructuredProductProductList).RootParent.CanWriteProperty("") Then Return False

            ' Deletion can be requested only for an existing product that Product.CanDelete()
            ' allows.
            If propertyName.Equals(_DeleteProductProperty.Name) Then Return Created AndAlso Product.CanDelete()

            If propertyName.Equals(_CreateProductProperty.Name) Then Return Not Created

            ' Active is locked while a delete is pending, since the row is reset to active after
            ' the delete.
            If propertyName.Equals(_ActiveProperty.Name) Then Return Not DeleteProduct

            ' The three text fields are read-only while their structure is enforced, because
            ' GenerateProductDetails owns them then.
            If propertyName.Equals(_CodeProperty.Name) Then Return Not EnforceCodeStructure

            If propertyName.Equals(_DescriptionProperty.Name) Then Return Not EnforceDescriptionStructure

            If propertyName.Equals(_ExtendedDescriptionProperty.Name) Then Return Not EnforceExtendedDescriptionStructure

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Combinations that neither exist nor are marked for creation count as valid, so unused
        ''' rows do not block saving the parent.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                If Created Or CreateProduct Then
                    Return MyBase.IsValid
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Rules of priority 1 run before those of priority 2 for the same property.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of StructuredProductProduct)(AddressOf NoDuplicateCodesAllowed, _CodeProperty, 1)
            ' The same rule is attached to all three enforcement flags, so changing any of them
            ' through its setter regenerates the text fields.
            ValidationRules.AddRule(Of StructuredProductProduct)(AddressOf UpdateCodeDescription, _EnforceCodeStructureProperty, 2)
            ValidationRules.AddRule(Of StructuredProductProduct)(AddressOf UpdateCodeDescription, _EnforceDescriptionStructureProperty, 2)
            ValidationRules.AddRule(Of StructuredProductProduct)(AddressOf UpdateCodeDescription, _EnforceExtendedDescriptionStructureProperty, 2)
        End Sub

        ''' <summary>
        ''' Fails with a message when the parent list reports another row with the same code; a row
        ''' with no parent list passes.
        ''' </summary>
        Private Shared Function NoDuplicateCodesAllowed(ByVal target As StructuredProductProduct, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Parent Is Nothing Then Return True

            If DirectCast(target.Parent, StructuredProductProductList).IsCodeDuplicate(target) Then
                e.Description = "A record with this value already exists"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Always returns True. It serves only to regenerate the text fields and never fails
        ''' validation.
        ''' </summary>
        Private Shared Function UpdateCodeDescription(ByVal target As StructuredProductProduct, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Without a parent list or root parent there are no segments to build from, so nothing
            ' is generated.
            If target.Parent Is Nothing OrElse TryCast(target.Parent, StructuredProductProductList).RootParent Is Nothing Then Return True

            target.GenerateProductDetails(DirectCast(target.Parent, StructuredProductProductList).RootParent, False)
            Return True
        End Function

#End Region

#End Region

#Region " Child Object Creation "

        ''' <summary>
        ''' Private so that instances come only from GetObject or NewObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Builds a child from the current reader row through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StructuredProductProduct
            Return DataPortal.FetchChild(Of StructuredProductProduct)(dr)
        End Function

        ''' <summary>
        ''' Builds an unsaved child through Child_Create, using the given structure values.
        ''' </summary>
        Friend Shared Function NewObject(ByVal Structures As ReadOnlyCollection(Of StructureInfo)) As StructuredProductProduct
            Return DataPortal.CreateChild(Of StructuredProductProduct)(Structures)
        End Function

        ''' <summary>
        ''' Defaults make a new combination active, not created, and fully enforced, so its text is
        ''' derived from its structures until the user turns that off.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal Structures As ReadOnlyCollection(Of StructureInfo))
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_CreatedProperty, False)
            LoadProperty(_EnforceCodeStructureProperty, True)
            LoadProperty(_EnforceDescriptionStructureProperty, True)
            LoadProperty(_EnforceExtendedDescriptionStructureProperty, True)
            LoadProperty(_SettingsManagedByProductProperty, False)
            LoadProperty(_StructuresProperty, Structures)

            ' MarkOld after the base create makes CSLA treat the row as existing and clean.
            ' Whether it is saved as a new product depends on CreateProduct, not on IsNew.
            MyBase.Child_Create()
            MarkOld()
        End Sub

        ''' <summary>
        ''' Reads one product row. The row is marked Created since it came from the database.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_CreatedProperty, True)
                LoadProperty(_EnforceCodeStructureProperty, .GetBoolean("EnforceCodeStructure"))
                LoadProperty(_EnforceDescriptionStructureProperty, .GetBoolean("EnforceDescriptionStructure"))
                LoadProperty(_EnforceExtendedDescriptionStructureProperty, .GetBoolean("EnforceExtendedDescriptionStructure"))
                LoadProperty(_SettingsManagedByProductProperty, .GetBoolean("SettingsManagedByProduct"))
                ' Runs a separate structure query for each fetched row, keyed by the id just
                ' loaded.
                LoadProperty(_StructuresProperty, StructureInfoList.GetProductStructureList(Id).ToList.AsReadOnly)
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share one path, since the flags rather than CSLA's state pick the
        ''' action.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As StructuredProduct)
            DoInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As StructuredProduct)
            DoInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As StructuredProduct)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Only one branch runs. CreateProduct is checked before DeleteProduct, and a row with none
        ''' of the three flags set does no database work.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal parent As StructuredProduct)
            If CreateProduct Then
                DoInsertUpdateProduct(parent, True)
                LoadProperty(_CreatedProperty, True)
                LoadProperty(_CreateProductProperty, False)
            ElseIf DeleteProduct Then
                Product.DeleteObject(Id)
                LoadProperty(_CreatedProperty, False)
                LoadProperty(_DeleteProductProperty, False)

                LoadProperty(_IdProperty, GetNextId)
                LoadProperty(_ActiveProperty, True)
            ElseIf Created Then
                DoInsertUpdateProduct(parent, False)
            End If
        End Sub

        ''' <summary>
        ''' Merges the product through [ic].[mergeProduct]; IsNew chooses between create-time and
        ''' update-time parameter values. The order that follows matters: the returned id must be
        ''' loaded before the structure links, children and logs use Id.
        ''' </summary>
        Private Sub DoInsertUpdateProduct(ByVal parent As StructuredProduct, ByVal IsNew As Boolean)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Called only when an existing product is being saved as inactive, before the
                ' merge runs.
                If Not IsNew AndAlso Not Active Then InactiveDeleteRule.CanMakeRecordInactive(GetType(Product), Id, True)

                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[mergeProduct]"

                    ' InputOutput lets the procedure return the stored product id, which is read
                    ' back after execution.
                    Dim idParameter As SqlParameter = cm.Parameters.AddWithValue("@ProductId", Id)
                    idParameter.Direction = ParameterDirection.InputOutput

                    Dim lastModifiedOn As SqlParameter = cm.Parameters.AddWithValue("@LastModifiedOn", Now)
                    lastModifiedOn.Direction = ParameterDirection.InputOutput

                    With cm.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@ExtendedDescription", ExtendedDescription)
                        .AddWithValue("@IsActive", Active)

                        .AddWithValue("@SortCodeId", parent.SortCodeId)
                        .AddWithValue("@ProductGroupId", parent.Group)

                        .AddWithValue("@MassValue", parent.Mass.Value)
                        .AddWithValue("@MassUnitId", parent.Mass.Measure)

                        .AddWithValue("@VolumeValue", parent.Volume.Value)
                        .AddWithValue("@VolumeUnitId", parent.Volume.Measure)

                        .AddWithValue("@Remarks", parent.Remarks)

                        .AddWithValue("@SalesTaxCodeId", parent.SalesTaxCodeId)
                        .AddWithValue("@PurchasesTaxCodeId", parent.PurchasesTaxCodeId)

                        .AddWithValue("@Website", parent.WebSite)
                        .AddWithValue("@DocumentFolder", parent.DocumentFolder)
                        .AddWithValue("@SalesNotes", parent.SalesNotes)

                        ' IIf evaluates both of its arguments, so each parent property is read
                        ' even when DBNull is sent. A new product, or one whose settings are not
                        ' managed by the product, gets the parent's value; otherwise the parameter
                        ' is DBNull.
                        .AddWithValue("@AllowSales", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.AllowSales, DBNull.Value))
                        .AddWithValue("@AllowPurchases", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.AllowPurchases, DBNull.Value))
                        .AddWithValue("@AllowJobs", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.AllowJobs, DBNull.Value))
                        .AddWithValue("@AllowService", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.AllowService, DBNull.Value))
                        .AddWithValue("@AllowInventory", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.AllowInventory, DBNull.Value))
                        .AddWithValue("@PrintLabels", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.PrintLabels, DBNull.Value))
                        .AddWithValue("@AllowSalesPick", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.AllowSalesPick, DBNull.Value))
                        .AddWithValue("@StockReplenishmentOptionId", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.StockReplenishmentOption, DBNull.Value))
                        .AddWithValue("@StopSaleOrders", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.StopSalesOrders, DBNull.Value))
                        .AddWithValue("@StopPurchaseOrders", IIf(IsNew OrElse Not SettingsManagedByProduct, parent.StopPurchaseOrders, DBNull.Value))

                        .AddWithValue("@ReplacementProductId", DBNull.Value)
                        ' Only new products get an explicit False; updates send DBNull.
                        If IsNew Then .AddWithValue("@ReplacementProductPrompt", False) Else .AddWithValue("@ReplacementProductPrompt", DBNull.Value)

                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@AllowNegativeStock", parent.AllowNegativeStock) Else .AddWithValue("@AllowNegativeStock", DBNull.Value)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@IsDiminishingStock", parent.IsDiminishingStock) Else .AddWithValue("@IsDiminishingStock", DBNull.Value)

                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@IsSerialTracked", parent.IsSerialTracked) Else .AddWithValue("@IsSerialTracked", DBNull.Value)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@AllowDuplicateSerialNo", parent.AllowDuplicateSerialNos) Else .AddWithValue("@AllowDuplicateSerialNo", DBNull.Value)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@IsLotTracked", parent.IsLotTracked) Else .AddWithValue("@IsLotTracked", DBNull.Value)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@IsLotUseByDateReqd", parent.LotUseByDateReqd) Else .AddWithValue("@IsLotUseByDateReqd", DBNull.Value)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@AllowTrackingOnStockIn", parent.AllowTrackingOnStockIn) Else .AddWithValue("@AllowTrackingOnStockIn", DBNull.Value)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@AllowTrackingOnStockOut", parent.AllowTrackingOnStockOut) Else .AddWithValue("@AllowTrackingOnStockOut", DBNull.Value)

                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@CostingMethod", parent.CostingMethod) Else .AddWithValue("@CostingMethod", DBNull.Value)
                        ' The transactions query runs only for an existing product whose settings
                        ' are not managed by the product, because OrElse and AndAlso
                        ' short-circuit; a product with transactions gets DBNull for its posting
                        ' method.
                        If IsNew OrElse (Not SettingsManagedByProduct AndAlso Not HasTransactionsRule.TransactionsExist(GetType(Product), Id)) Then _
                            .AddWithValue("@InventoryPostByMethodId", parent.PostingMethod) Else .AddWithValue("@InventoryPostByMethodId", DBNull.Value)

                        ' New product: the parent's standard cost under Standard costing, else 0.
                        ' Existing and not managed: 0 for other methods and the standard cost
                        ' under Standard. Existing and managed: the parameter is not added at all,
                        ' unlike the DBNull cases above.
                        If IsNew OrElse (Not SettingsManagedByProduct AndAlso parent.CostingMethod <> InventoryCostingMethod.Standard) Then
                            .AddWithValue("@StandardCost", If(parent.CostingMethod = InventoryCostingMethod.Standard, parent.StandardCost, 0D))
                        ElseIf Not SettingsManagedByProduct AndAlso parent.CostingMethod = InventoryCostingMethod.Standard Then
                            .AddWithValue("@StandardCost", parent.StandardCost)
                        End If
                        ' For a product whose settings it manages, each of these parameters is
                        ' left out of the command rather than sent as DBNull.
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@LastCost", parent.LastCost)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@BackToBackOrderingMethodId", parent.BackToBackOrderingMethodId)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@AllowUnitCostEdit", parent.AllowUnitCostEdit)
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@MinimumMarkup", parent.MinimumMarkup) 'Deprecated
                        If IsNew OrElse Not SettingsManagedByProduct Then .AddWithValue("@MinimumInventoryMarkupMethodId", parent.MinimumMarkupMethod)


                        .AddWithValue("@SourceFromProductId", DBNull.Value)
                        ' Source-from choice and ratio method get fixed defaults only for a new
                        ' product; updates send DBNull.
                        .AddWithValue("@SourceFromProductChoiceId", IIf(IsNew, SourceFromProductChoice.AllFromSourceFromProduct, DBNull.Value))
                        .AddWithValue("@SourceFromProductRatioMethodId", IIf(IsNew, SourceFromProductRatioMethod.UnitOfMeasure, DBNull.Value))
                        .AddWithValue("@SourceFromProductRatio", DBNull.Value)

                        .AddWithValue("@StructuredProductId", parent.Id)
                        .AddWithValue("@EnforceCodeStructure", EnforceCodeStructure)
                        .AddWithValue("@EnforceDescriptionStructure", EnforceDescriptionStructure)
                        .AddWithValue("@EnforceExtendedDescriptionStructure", EnforceExtendedDescriptionStructure)
                        .AddWithValue("@SettingsManagedByProduct", SettingsManagedByProduct)
                        ' Sent as the inverse of SettingsManagedByProduct.
                        .AddWithValue("@OverrideSettingsManagedByProduct", Not SettingsManagedByProduct)

                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    ' DirectCast on the next line throws if the procedure leaves the id output
                    ' null.
                    cm.ExecuteNonQuery()
                    LoadProperty(_IdProperty, DirectCast(idParameter.Value, Integer))
                End Using

                ' Structure links are inserted only at creation, one row per structure value.
                If IsNew Then
                    Structures.ToList.ForEach(Sub(obj As StructureInfo)
                                                  AddStructuredIdToProduct(obj.Id)
                                              End Sub)
                End If

                ' Runs after the id has been loaded, since every child merge uses Id.
                UpdateProductChildren(parent, IsNew)

                ' Logging 
                ScalarCommand.ExecuteNonQuery("[admin].[changeLogMassUpdate]", New Dictionary(Of String, Object) From{ _
                    {"@SchemaName", "ic"}, _
                    {"@TableName", "Product"}, _
                    {"@Id", Id}, _
                    {"@RootId", Id}, _
                    {"@Type", If(IsNew, "I", "U")}}, False)

                ' Records the action as Created or Updated to match the change-log type "I" or "U"
                ' above.
                ApplicationLog.WriteEntry(Id, GetType(Product), If(IsNew, ApplicationLogAction.Created, ApplicationLogAction.Updated))
            End Using
        End Sub

        ''' <summary>
        ''' Inserts one product-to-structure link using the current Id.
        ''' </summary>
        Private Sub AddStructuredIdToProduct(ByVal StructureId As Integer)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using ccm = mgr.Connection.CreateCommand
                    ccm.CommandType = CommandType.Text
                    ' String.Format inserts only fixed table and column names; the two values are
                    ' passed as parameters.
                    ccm.CommandText = String.Format("INSERT INTO {0} ({1}, {2}) VALUES (@ProductId, @StructureId)", "[ic].[ProductStructuredStockStructure]", _
                           "ProductId", "StructureId")

                    ccm.Parameters.AddWithValue("@ProductId", Id)
                    ccm.Parameters.AddWithValue("@StructureId", StructureId)

                    ccm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A new product receives every child row of the parent; an existing product receives only
        ''' the parent's child rows that are themselves new.
        ''' </summary>
        Private Sub UpdateProductChildren(ByVal parent As StructuredProduct, ByVal IsNew As Boolean)
            parent.StructuredProductLocations.ToList.ForEach(Sub(obj As StructuredProductLocation)
                                                                 ' Each merge gets 0 as its id, and the returned id
                                                                 ' is not read back.
                                                                 If (IsNew OrElse obj.IsNew) Then UpdateProductLocation(obj, 0)
                                                             End Sub)


            parent.StructuredProductPrices.ToList.ForEach(Sub(obj As StructuredProductPrice)
                                                              If (IsNew OrElse obj.IsNew) Then UpdateProductPrice(obj, 0)
                                                          End Sub)

            parent.StructuredProductSuppliers.ToList.ForEach(Sub(obj As StructuredProductSupplier)
                                                                 If (IsNew OrElse obj.IsNew) Then UpdateProductSupplier(obj, 0)
                                                             End Sub)

            parent.StructuredProductUnitsOfMeasure.ToList.ForEach(Sub(obj As StructuredProductUnitOfMeasure)
                                                                      If (IsNew OrElse obj.IsNew) Then UpdateProductUnitOfMeasure(obj, 0)
                                                                  End Sub)
        End Sub

        ''' <summary>
        ''' Merges one location row of the parent into this product through
        ''' [ic].[mergeProductLocation].
        ''' </summary>
        Private Sub UpdateProductLocation(ByVal location As StructuredProductLocation, ByVal ProductLocationId As Integer)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[mergeProductLocation]"

                    ' Built explicitly as an Int InputOutput parameter so the procedure can return
                    ' the new row id.
                    Dim idParameter As New SqlParameter("@ProductLocationId", SqlDbType.Int) With {
                        .Direction = ParameterDirection.InputOutput,
                        .Value = ProductLocationId
                    }
                    cm.Parameters.Add(idParameter)

                    cm.Parameters.AddWithValue("@ProductId", Id)
                    cm.Parameters.AddWithValue("@LocationId", location.LocationId)
                    cm.Parameters.AddWithValue("@BinNo", location.BinNumber)
                    cm.Parameters.AddWithValue("@ReorderLevel", location.ReorderLevel)
                    cm.Parameters.AddWithValue("@MaximumLevel", location.MaximumLevel)
                    cm.Parameters.AddWithValue("@DaysToDeliver", location.DaysToDeliver)
                    cm.Parameters.AddWithValue("@AllowSales", location.AllowSales)
                    cm.Parameters.AddWithValue("@AllowPurchases", location.AllowPurchases)
                    cm.Parameters.AddWithValue("@AllowJobs", location.AllowJobs)
                    cm.Parameters.AddWithValue("@AllowService", location.AllowService)
                    cm.Parameters.AddWithValue("@AllowInventory", location.AllowInventory)
                    cm.Parameters.AddWithValue("@AlternatePurchaseLocationId", location.AlternatePurchaseLocation)
                    cm.Parameters.AddWithValue("@LastPurchaseCost", location.LastPurchaseCost)

                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Merges one price row of the parent into this product.
        ''' </summary>
        Private Sub UpdateProductPrice(ByVal price As StructuredProductPrice, ByVal ProductPriceId As Integer)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[mergeProductPrice]"

                    Dim idParameter As New SqlParameter("@ProductPriceId", SqlDbType.Int) With {
                        .Direction = ParameterDirection.InputOutput,
                        .Value = ProductPriceId
                    }
                    cm.Parameters.Add(idParameter)

                    cm.Parameters.AddWithValue("@ProductId", Id)
                    cm.Parameters.AddWithValue("@PriceScaleId", price.PriceScaleId)
                    cm.Parameters.AddWithValue("@Price", price.ExclusivePrice)
                    cm.Parameters.AddWithValue("@TaxCodeId", price.TaxCode)
                    cm.Parameters.AddWithValue("@UseMarkupPercentage", price.UseMarkupPercentage)

                    ' Markup percentage and costing method are sent only when markup pricing is
                    ' on, and are left out of the command otherwise.
                    If price.UseMarkupPercentage Then
                        cm.Parameters.AddWithValue("@MarkupPercentage", price.MarkupPercentage)
                        cm.Parameters.AddWithValue("@MarkupCostingMethodId", price.MarkupCostingMethod)
                    End If

                    cm.Parameters.AddWithValue("@UseMarkupRange", price.UseMarkupRange)

                    ' Minimum and maximum markup are sent only when a markup range is used.
                    If price.UseMarkupRange Then
                        cm.Parameters.AddWithValue("@MinimumMarkupPercentage", price.MinimumMarkupPercentage)
                        cm.Parameters.AddWithValue("@MaximumMarkupPercentage", price.MaximumMarkupPercentage)
                    End If

                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Merges one supplier link of the parent into this product.
        ''' </summary>
        Private Sub UpdateProductSupplier(ByVal supplier As StructuredProductSupplier, ByVal ProductSupplierId As Integer)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[mergeProductSupplier]"

                    Dim idParameter As New SqlParameter("@ProductSupplierId", SqlDbType.Int) With {
                        .Direction = ParameterDirection.InputOutput,
                        .Value = ProductSupplierId
                    }
                    cm.Parameters.Add(idParameter)

                    cm.Parameters.AddWithValue("@ProductId", Id)
                    cm.Parameters.AddWithValue("@SupplierId", supplier.SupplierId)
                    cm.Parameters.AddWithValue("@Code", supplier.SupplierProductCode)
                    cm.Parameters.AddWithValue("@Notes", supplier.Notes)
                    cm.Parameters.AddWithValue("@IsBackToBackSupplier", supplier.IsBackToBackSupplier)
                    cm.Parameters.AddWithValue("@SupplierPriority", supplier.SupplierPriority)

                    ' Supplier unit of measure fields are always sent as DBNull.
                    cm.Parameters.AddWithValue("@UnitOfMeasureId", DBNull.Value)
                    cm.Parameters.AddWithValue("@UnitOfMeasureQuantity", DBNull.Value)
                    cm.Parameters.AddWithValue("@UnitOfMeasureMinimumQuantity", DBNull.Value)

                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Merges one unit-of-measure row of the parent into this product, with its default, sell
        ''' and purchase flags.
        ''' </summary>
        Private Sub UpdateProductUnitOfMeasure(ByVal measure As StructuredProductUnitOfMeasure, ByVal ProductUnitOfMeasureId As Integer)
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = mgr.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[ic].[mergeProductUnitOfMeasure]"

                    Dim idParameter As New SqlParameter("@ProductUnitOfMeasureId", SqlDbType.Int) With {
                        .Direction = ParameterDirection.InputOutput,
                        .Value = ProductUnitOfMeasureId
                    }
                    cm.Parameters.Add(idParameter)

                    cm.Parameters.AddWithValue("@ProductId", Id)
                    cm.Parameters.AddWithValue("@UnitOfMeasureId", measure.UnitOfMeasureId)
                    cm.Parameters.AddWithValue("@IsDefault", measure.IsDefault)
                    cm.Parameters.AddWithValue("@CanSell", measure.CanSell)
                    cm.Parameters.AddWithValue("@CanPurchase", measure.CanPurchase)

                    cm.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
