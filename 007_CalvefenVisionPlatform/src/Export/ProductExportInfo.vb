' Holds one product row for export as a read-only CSLA child object. Its registered properties are
' filled once from an ExtendedSafeDataReader row and after that are only read. GetObject passes
' the reader to DataPortal.FetchChild, which creates the instance through the parameterless
' constructor and then runs Child_Fetch. Child_Fetch copies each column into its registered
' property, builds Mass and Volume values from pairs of columns, and fetches custom fields only
' when the extended property list may be accessed. The reader must already sit on the row being
' loaded, and Id must be loaded before the custom-field fetch uses it.
Imports Csla
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Text
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.BusinessBases
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.UnitManagement.Extensions
Imports Calvefen.Vision.Platform.Core.UnitManagement.Validation
Imports Calvefen.Vision.Platform.Validation

Namespace Export

    ''' <summary>
    ''' Registers CalvefenTypeDescriptionProvider as this type's TypeDescriptor source, so code that
    ''' discovers properties through System.ComponentModel, such as data binding or grid columns,
    ''' goes through that provider to find them.
    ''' </summary>
    <TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of ProductExportInfo)))> _
    Public Class ProductExportInfo
        Inherits CalvefenReadOnlyBase(Of ProductExportInfo)
        Implements IExtendedPropertyInfoList

        ''' <summary>
        ''' Each value pairs a shared PropertyInfo with a public getter. RegisterProperty creates
        ''' the PropertyInfo once per type, and the lambda names the public property it belongs to.
        ''' Values live in CSLA's field manager and are written only by LoadProperty in Child_Fetch,
        ''' so nothing changes them after the fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base class's Id, so code that works with the base type gets the product
        ''' key loaded from the ProductId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                ' ReadProperty returns the stored value without CSLA's per-property read
                ' authorization check. This file mixes ReadProperty and GetProperty, so whether a
                ' property honors read rules depends on which one its getter calls.
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code, Description and ExtendedDescription come straight from columns of the same names,
        ''' with no trimming or formatting here.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return ReadProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return ReadProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return ReadProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' IsActive is a plain flag from the IsActive column; this object does not filter anything
        ''' on it.
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive As Boolean
            Get
                Return ReadProperty(_IsActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        Public ReadOnly Property SortCode As String
            Get
                Return ReadProperty(_SortCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        Public ReadOnly Property SortCodeDescription As String
            Get
                Return ReadProperty(_SortCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' GroupCode and GroupDescription are loaded from the ProductGroupCode and
        ''' ProductGroupDescription columns, so a rename on either side must be matched in
        ''' Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupCode)
        Public ReadOnly Property GroupCode As String
            Get
                Return ReadProperty(_GroupCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
        Public ReadOnly Property GroupDescription As String
            Get
                Return ReadProperty(_GroupDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' CostMethod is loaded from the CostingMethod column and kept as text, not mapped to an
        ''' enumeration.
        ''' </summary>
        Private Shared ReadOnly _CostMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostMethod)
        Public ReadOnly Property CostMethod As String
            Get
                Return ReadProperty(_CostMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' The sales and purchases tax codes and their descriptions are loaded from columns whose
        ''' description names end in CodeDescription, as in SalesTaxCodeDescription.
        ''' </summary>
        Private Shared ReadOnly _SalesTaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesTaxCode)
        Public ReadOnly Property SalesTaxCode As String
            Get
                Return ReadProperty(_SalesTaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesTaxDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesTaxDescription)
        Public ReadOnly Property SalesTaxDescription As String
            Get
                Return ReadProperty(_SalesTaxDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchasesTaxCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchasesTaxCode)
        Public ReadOnly Property PurchasesTaxCode As String
            Get
                Return ReadProperty(_PurchasesTaxCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PurchasesTaxDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchasesTaxDescription)
        Public ReadOnly Property PurchasesTaxDescription As String
            Get
                Return ReadProperty(_PurchasesTaxDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _WebSiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WebSite)
        Public ReadOnly Property WebSite As String
            Get
                Return ReadProperty(_WebSiteProperty)
            End Get
        End Property

        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Public ReadOnly Property DocumentFolder As String
            Get
                Return ReadProperty(_DocumentFolderProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks As String
            Get
                Return ReadProperty(_RemarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' The lower-case field name is used as it stands in Child_Fetch, so a rename must change
        ''' both places.
        ''' </summary>
        Private Shared ReadOnly _notesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return ReadProperty(_notesProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNegativeStock)
        Public ReadOnly Property AllowNegativeStock As Boolean
            Get
                Return ReadProperty(_AllowNegativeStockProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesNotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesNotes)
        Public ReadOnly Property SalesNotes As String
            Get
                Return ReadProperty(_SalesNotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' DiminishingStock is loaded from the IsDiminishingStock column; the Is prefix is dropped
        ''' in the property name.
        ''' </summary>
        Private Shared ReadOnly _DiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DiminishingStock)
        Public ReadOnly Property DiminishingStock As Boolean
            Get
                Return ReadProperty(_DiminishingStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' From here through StockReplenishmentOption, and again for the minimum markup values,
        ''' getters use GetProperty. That means CSLA's read authorization is checked, and the
        ''' property's default value (False or an empty value) comes back instead of the stored one
        ''' when a rule denies reading.
        ''' </summary>
        Private Shared ReadOnly _AllowPickAndPackProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPickAndPack)
        ''' <summary>
        ''' Loaded from the AllowSalesPick column, not from a column named after this property.
        ''' </summary>
        Public ReadOnly Property AllowPickAndPack As Boolean
            Get
                Return GetProperty(_AllowPickAndPackProperty)
            End Get
        End Property

        Private Shared ReadOnly _PrintLabelsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PrintLabels)
        Public ReadOnly Property PrintLabels As Boolean
            Get
                Return GetProperty(_PrintLabelsProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        Public ReadOnly Property AllowSales As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Public ReadOnly Property AllowPurchases As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Public ReadOnly Property AllowJobs As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Public ReadOnly Property AllowService As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
        Public ReadOnly Property AllowInventory As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' StopPurchaseOrders and StopSaleOrders are flags copied as stored; this object enforces
        ''' nothing with them.
        ''' </summary>
        Private Shared ReadOnly _StopPurchaseOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopPurchaseOrders)
        Public ReadOnly Property StopPurchaseOrders As Boolean
            Get
                Return GetProperty(_StopPurchaseOrdersProperty)
            End Get
        End Property

        Private Shared ReadOnly _StopSaleOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopSaleOrders)
        Public ReadOnly Property StopSaleOrders As Boolean
            Get
                Return GetProperty(_StopSaleOrdersProperty)
            End Get
        End Property

        ''' <summary>
        ''' The replacement product is carried only as its code, description and prompt flag, copied
        ''' from columns of the same names, and not as a loaded product object.
        ''' </summary>
        Private Shared ReadOnly _ReplacementProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReplacementProductCode)
        Public ReadOnly Property ReplacementProductCode As String
            Get
                Return GetProperty(_ReplacementProductCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReplacementProductDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ReplacementProductDescription)
        Public ReadOnly Property ReplacementProductDescription As String
            Get
                Return GetProperty(_ReplacementProductDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReplacementProductPromptProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ReplacementProductPrompt)
        Public ReadOnly Property ReplacementProductPrompt As Boolean
            Get
                Return GetProperty(_ReplacementProductPromptProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsGiftCardProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsGiftCard)
        Public ReadOnly Property IsGiftCard As Boolean
            Get
                Return GetProperty(_IsGiftCardProperty)
            End Get
        End Property

        Private Shared ReadOnly _StockReplenishmentOptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StockReplenishmentOption)
        ''' <summary>
        ''' The Required attribute only marks the property. This class has no setter and no rule
        ''' code of its own that acts on the mark.
        ''' </summary>
        <Required()> _
        Public ReadOnly Property StockReplenishmentOption As String
            Get
                Return GetProperty(_StockReplenishmentOptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The serial and lot tracking flags return to ReadProperty, so they skip the read
        ''' authorization that the preceding group applies.
        ''' </summary>
        Private Shared ReadOnly _SerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SerialTracked)
        Public ReadOnly Property SerialTracked As Boolean
            Get
                Return ReadProperty(_SerialTrackedProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowTrackingOnStockInProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockIn)
        Public ReadOnly Property AllowTrackingOnStockIn As Boolean
            Get
                Return ReadProperty(_AllowTrackingOnStockInProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowTrackingOnStockOutProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockOut)
        Public ReadOnly Property AllowTrackingOnStockOut As Boolean
            Get
                Return ReadProperty(_AllowTrackingOnStockOutProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the AllowDuplicateSerialNo column.
        ''' </summary>
        Private Shared ReadOnly _AllowDuplicateSerialProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDuplicateSerial)
        Public ReadOnly Property AllowDuplicateSerial As Boolean
            Get
                Return ReadProperty(_AllowDuplicateSerialProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotTracked)
        Public ReadOnly Property LotTracked As Boolean
            Get
                Return ReadProperty(_LotTrackedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the IsLotUseByDateReqd column.
        ''' </summary>
        Private Shared ReadOnly _LotUseByDateRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotUseByDateRequired)
        Public ReadOnly Property LotUseByDateRequired As Boolean
            Get
                Return ReadProperty(_LotUseByDateRequiredProperty)
            End Get
        End Property

        ''' <summary>
        ''' LastCost and StandardCost are decimals read with GetDecimal, unlike
        ''' SourceFromProductRatio, which keeps a database null as Nothing.
        ''' </summary>
        Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastCost)
        Public ReadOnly Property LastCost As Decimal
            Get
                Return ReadProperty(_LastCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _StandardCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StandardCost)
        Public ReadOnly Property StandardCost As Decimal
            Get
                Return ReadProperty(_StandardCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' TotalQuantity and TotalValue come from the QuantityOnHand and ValueOnHand columns as the
        ''' query supplies them; nothing here sums or recalculates them.
        ''' </summary>
        Private Shared ReadOnly _TotalQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalQuantity)
        Public ReadOnly Property TotalQuantity As Decimal
            Get
                Return ReadProperty(_TotalQuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalValue)
        Public ReadOnly Property TotalValue As Decimal
            Get
                Return ReadProperty(_TotalValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' BaseUOM and its description come from the DefaultUnitOfMeasureCode and
        ''' DefaultUnitOfMeasureDescription columns.
        ''' </summary>
        Private Shared ReadOnly _BaseUOMProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BaseUOM)
        Public ReadOnly Property BaseUOM As String
            Get
                Return ReadProperty(_BaseUOMProperty)
            End Get
        End Property

        Private Shared ReadOnly _BaseUOMDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BaseUOMDescription)
        Public ReadOnly Property BaseUOMDescription As String
            Get
                Return ReadProperty(_BaseUOMDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _BackToBackOrderingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BackToBackOrderingMethod)
        Public ReadOnly Property BackToBackOrderingMethod As String
            Get
                Return ReadProperty(_BackToBackOrderingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowUnitCostEditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowUnitCostEdit)
        Public ReadOnly Property AllowUnitCostEdit As Boolean
            Get
                Return ReadProperty(_AllowUnitCostEditProperty)
            End Get
        End Property

        ''' <summary>
        ''' MinimumMarkup is read through GetProperty and so is subject to read authorization, while
        ''' the neighbouring cost values use ReadProperty.
        ''' </summary>
        Private Shared ReadOnly _MinimumMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumMarkup)
        Public ReadOnly Property MinimumMarkup As Decimal
            Get
                Return GetProperty(_MinimumMarkupProperty)
            End Get
        End Property
        ''' <summary>
        ''' Loaded from the MinimumInventoryMarkupMethod column and kept as text.
        ''' </summary>
        Private Shared ReadOnly _MinimumMarkupMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MinimumMarkupMethod)
        Public ReadOnly Property MinimumMarkupMethod As String
            Get
                Return GetProperty(_MinimumMarkupMethodProperty)
            End Get
        End Property

        ' Weight
        Private _MassProperty As Mass
        ''' <summary>
        ''' Weight is kept in a private Mass field rather than a registered property. It is set only
        ''' in Child_Fetch, sits outside CSLA's field manager and has no read authorization, so
        ''' these getters depend on a fetch having run.
        ''' </summary>
        Public ReadOnly Property BaseWeightValue() As Decimal
            Get
                ' The numeric weight from the MassValue column, in whatever unit Measure names.
                Return _MassProperty.Value
            End Get
        End Property
        ''' <summary>
        ''' Measure holds the Enumerations.MassUnit read from MassUnitId. The enum format "F" writes
        ''' the member name rather than the number, so a stored id of 3 appears as the name of the
        ''' member with value 3, not as "3".
        ''' </summary>
        Public ReadOnly Property BaseWeightUnit() As String
            Get
                Return _MassProperty.Measure.ToString("F")
            End Get
        End Property

        ' Volume
        Private _VolumeProperty As Volume
        ''' <summary>
        ''' Volume follows the same pattern as weight: a private field set only in Child_Fetch from
        ''' the VolumeValue and VolumeUnitId columns.
        ''' </summary>
        Public ReadOnly Property BaseVolumeValue() As Decimal
            Get
                Return _VolumeProperty.Value
            End Get
        End Property

        ''' <summary>
        ''' The "F" format gives the Enumerations.VolumeUnit member name rather than its numeric id.
        ''' </summary>
        Public ReadOnly Property BaseVolumeUnit() As String
            Get
                Return _VolumeProperty.Measure.ToString("F")
            End Get
        End Property

        ''' <summary>
        ''' Combines value and unit into one string using Mass's own "S" format, for consumers that
        ''' want a single weight column instead of the separate value and unit properties.
        ''' </summary>
        Public ReadOnly Property BaseWeight As String
            Get
                Return _MassProperty.ToString("S")
            End Get
        End Property
        ''' <summary>
        ''' The single-string form of volume, produced by Volume's own "S" format.
        ''' </summary>
        Public ReadOnly Property BaseVolume As String
            Get
                Return _VolumeProperty.ToString("S")
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the InventoryPostByMethod column.
        ''' </summary>
        Private Shared ReadOnly _PostByMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostByMethod)
        Public ReadOnly Property PostByMethod As String
            Get
                Return ReadProperty(_PostByMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' SourceFromProduct holds the code from the SourceFromProductCode column; the related
        ''' description, choice and ratio method follow as separate strings.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceFromProduct)
        Public ReadOnly Property SourceFromProduct As String
            Get
                Return ReadProperty(_SourceFromProductProperty)
            End Get
        End Property


        Private Shared ReadOnly _SourceFromProductDescriptionProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SourceFromProductDescription)
        Public ReadOnly Property SourceFromProductDescription As String
            Get
                Return ReadProperty(_SourceFromProductDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the SourceFromProductChoice column.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductMethodChoiceProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SourceFromProductMethodChoice)
        Public ReadOnly Property SourceFromProductMethodChoice As String
            Get
                Return ReadProperty(_SourceFromProductMethodChoiceProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceFromProductRatioMethodProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SourceFromProductRatioMethod)
        Public ReadOnly Property SourceFromProductRatioMethod As String
            Get
                Return ReadProperty(_SourceFromProductRatioMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' The only nullable registered value. GetNullableDecimal keeps a database null as Nothing,
        ''' so callers must check HasValue and can tell "no ratio" apart from a ratio of 0.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductRatioProperty As PropertyInfo(Of Nullable(Of Decimal)) = _
            RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.SourceFromProductRatio)
        Public ReadOnly Property SourceFromProductRatio As Nullable(Of Decimal)
            Get
                Return ReadProperty(_SourceFromProductRatioProperty)
            End Get
        End Property

        ''' <summary>
        ''' Remains Nothing unless Child_Fetch's access check passes. It is typed with ProductInfo
        ''' rather than with this class.
        ''' </summary>
        Private _extendedProperties As CustomFields(Of ProductInfo)
        ''' <summary>
        ''' Tags the custom fields with "Product" and exposes them through
        ''' IExtendedPropertyInfoList; the value can be Nothing when access was not granted during
        ''' the fetch.
        ''' </summary>
        <ExtendedPropertyObject("Product")> _
        Public ReadOnly Property ExtendedProperties As ICustomFields Implements IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return _extendedProperties
            End Get
        End Property

        ''' <summary>
        ''' DataPortal.FetchChild needs a parameterless constructor to create the instance before it
        ''' calls Child_Fetch. An instance built directly has no loaded values and unset weight and
        ''' volume fields.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Friend, so it is reachable only inside this assembly. The caller must pass a reader
        ''' already positioned on the product row, and each call builds one object from that current
        ''' row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ProductExportInfo
            ' FetchChild creates the object and routes the reader to the matching Child_Fetch
            ' overload, marking the result as a child of whatever collection holds it.
            Return DataPortal.FetchChild(Of ProductExportInfo)(dr)
        End Function

        ''' <summary>
        ''' Called by the data portal, not directly, which is why it can be Private. Columns are
        ''' looked up by name, so a column missing from the query makes that lookup fail and no
        ''' object is returned.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr

                ' Id must be loaded first. The custom-field fetch at the end passes Id, and if it
                ' ran before this line it would get the integer default 0 instead of the product
                ' key.
                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_SortCodeProperty, .GetString("SortCode"))
                LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
                ' The reader's group columns carry a Product prefix that the property names drop.
                LoadProperty(_GroupCodeProperty, .GetString("ProductGroupCode"))
                LoadProperty(_GroupDescriptionProperty, .GetString("ProductGroupDescription"))
                LoadProperty(_CostMethodProperty, .GetString("CostingMethod"))
                LoadProperty(_SalesTaxCodeProperty, .GetString("SalesTaxCode"))
                LoadProperty(_SalesTaxDescriptionProperty, .GetString("SalesTaxCodeDescription"))
                LoadProperty(_PurchasesTaxCodeProperty, .GetString("PurchasesTaxCode"))
                LoadProperty(_PurchasesTaxDescriptionProperty, .GetString("PurchasesTaxCodeDescription"))
                LoadProperty(_WebSiteProperty, .GetString("Website"))
                LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                LoadProperty(_RemarksProperty, .GetString("Remarks"))
                LoadProperty(_notesProperty, .GetString("Notes"))
                LoadProperty(_SalesNotesProperty, .GetString("SalesNotes"))
                ' Boolean columns are read with GetBoolean; several carry an Is prefix in the
                ' database that the property names omit.
                LoadProperty(_AllowNegativeStockProperty, .GetBoolean("AllowNegativeStock"))
                LoadProperty(_DiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
                LoadProperty(_SerialTrackedProperty, .GetBoolean("IsSerialTracked"))
                LoadProperty(_AllowTrackingOnStockInProperty, .GetBoolean("AllowTrackingOnStockIn"))
                LoadProperty(_AllowTrackingOnStockOutProperty, .GetBoolean("AllowTrackingOnStockOut"))
                LoadProperty(_AllowDuplicateSerialProperty, .GetBoolean("AllowDuplicateSerialNo"))
                LoadProperty(_LotTrackedProperty, .GetBoolean("IsLotTracked"))
                LoadProperty(_LotUseByDateRequiredProperty, .GetBoolean("IsLotUseByDateReqd"))
                ' Cost, quantity and markup columns are read with GetDecimal and stored without
                ' rounding.
                LoadProperty(_LastCostProperty, .GetDecimal("LastCost"))
                LoadProperty(_StandardCostProperty, .GetDecimal("StandardCost"))
                ' Stock totals arrive already computed under the QuantityOnHand and ValueOnHand
                ' names.
                LoadProperty(_TotalQuantityProperty, .GetDecimal("QuantityOnHand"))
                LoadProperty(_TotalValueProperty, .GetDecimal("ValueOnHand"))
                LoadProperty(_BaseUOMProperty, .GetString("DefaultUnitOfMeasureCode"))
                LoadProperty(_BaseUOMDescriptionProperty, .GetString("DefaultUnitOfMeasureDescription"))
                LoadProperty(_BackToBackOrderingMethodProperty, .GetString("BackToBackOrderingMethod"))
                LoadProperty(_AllowUnitCostEditProperty, .GetBoolean("AllowUnitCostEdit"))
                LoadProperty(_MinimumMarkupProperty, .GetDecimal("MinimumMarkup"))
                LoadProperty(_MinimumMarkupMethodProperty, .GetString("MinimumInventoryMarkupMethod"))
                ' Builds Mass from two columns, a decimal value and a unit id converted by GetEnum
                ' to Enumerations.MassUnit. edr is named explicitly here but is the same reader
                ' the With block uses.
                _MassProperty = New Mass() With {.Value = edr.GetDecimal("MassValue"), .Measure = edr.GetEnum(Of Enumerations.MassUnit)("MassUnitId")}
                ' Volume is built the same way from VolumeValue and VolumeUnitId converted to
                ' Enumerations.VolumeUnit.
                _VolumeProperty = New Volume() With {.Value = edr.GetDecimal("VolumeValue"), .Measure = edr.GetEnum(Of Enumerations.VolumeUnit)("VolumeUnitId")}
                LoadProperty(_PostByMethodProperty, .GetString("InventoryPostByMethod"))

                ' The flags in this block are exposed through GetProperty getters.
                ' AllowPickAndPack reads from AllowSalesPick.
                LoadProperty(_AllowPickAndPackProperty, .GetBoolean("AllowSalesPick"))
                LoadProperty(_PrintLabelsProperty, .GetBoolean("PrintLabels"))
                LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
                LoadProperty(_StopPurchaseOrdersProperty, .GetBoolean("StopPurchaseOrders"))
                LoadProperty(_StopSaleOrdersProperty, .GetBoolean("StopSaleOrders"))
                LoadProperty(_ReplacementProductCodeProperty, .GetString("ReplacementProductCode"))

                LoadProperty(_ReplacementProductDescriptionProperty, .GetString("ReplacementProductDescription"))
                LoadProperty(_ReplacementProductPromptProperty, .GetBoolean("ReplacementProductPrompt"))
                ' Stored as the raw string, with no check against known replenishment options.
                LoadProperty(_StockReplenishmentOptionProperty, .GetString("StockReplenishmentOption"))
                LoadProperty(_IsGiftCardProperty, .GetBoolean("IsGiftCard"))
                LoadProperty(_SourceFromProductProperty, .GetString("SourceFromProductCode"))
                LoadProperty(_SourceFromProductDescriptionProperty, .GetString("SourceFromProductDescription"))
                LoadProperty(_SourceFromProductMethodChoiceProperty, .GetString("SourceFromProductChoice"))
                LoadProperty(_SourceFromProductRatioMethodProperty, .GetString("SourceFromProductRatioMethod"))

                ' Uses the nullable reader so a null ratio stays Nothing instead of becoming 0.
                LoadProperty(_SourceFromProductRatioProperty, .GetNullableDecimal("SourceFromProductRatio"))


                ' Checks whether the current user may access the extended property info list type.
                ' If not, _extendedProperties stays Nothing and ExtendedProperties returns
                ' Nothing, so consumers must handle a missing value.
                If CalvefenReadOnlyListBase(Of Inventory.Enquiry.ExtendedPropertyInfoList, Common.Enquiry.ExtendedPropertyInfo).CanAccess() Then
                    ' Passes the product Id and the same reader to the CustomFields child fetch,
                    ' which relies on Id having been loaded earlier in this method.
                    _extendedProperties = DataPortal.FetchChild(Of CustomFields(Of ProductInfo))(Id, edr)
                End If

            End With


        End Sub

    End Class

End Namespace
