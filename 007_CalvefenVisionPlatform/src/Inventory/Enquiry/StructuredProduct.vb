Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Interfaces
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.UnitManagement.Base
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations

Namespace Inventory.Enquiry


    ''' <summary>
    ''' Read-only enquiry view of one structured product. Summary fields and units of measure are
    ''' loaded in a single fetch, while related histories and lists load on first read and are then
    ''' kept for the object's lifetime.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StructuredProduct
        Inherits CalvefenReadOnlyBase(Of StructuredProduct)
        Implements ICustomViewData

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Every value on this class lives in the framework's field manager under a shared
        ''' PropertyInfo that is registered once per type. The lambda only names the property.
        ''' Scalar values are written by LoadProperty in DataPortal_Fetch, and the getters read them
        ''' back with GetProperty, which also applies the framework's read-authorization check.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Id is set from the StructuredProductId column of the summary row, not copied from the
        ''' fetch criteria. Every lazily loaded history and list below, and the custom view cache at
        ''' the end, passes this value, so they all describe the product whose row was read.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProductStructureId comes from the same summary row. It is the value the
        ''' ProductStructureDetail getter compares its cached detail's Id against before deciding
        ''' whether to reload.
        ''' </summary>
        Private Shared ReadOnly _ProductStructureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductStructureId)
        <Required()> _
        Public ReadOnly Property ProductStructureId() As Integer
            Get
                Return GetProperty(_ProductStructureIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code and Description both feed the computed FullName, so any change to how either column
        ''' is loaded also changes that text.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' ExtendedDescription is copied unchanged from its column. Unlike the code-and-description
        ''' properties below, it is not passed through FormatCodeAndDescription.
        ''' </summary>
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' FullName is not registered with the field manager, so it holds no value of its own and
        ''' is rebuilt from Description and Code on every read.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                ' For Description "Widget" and Code "W100" this gives "Widget (W100)". Nothing
                ' values format as empty text, so a product with neither gives " ()".
                Return String.Format("{0} ({1})", Description, Code)
            End Get
        End Property

        ''' <summary>
        ''' SortCodeDescription holds one formatted string. In the fetch, the SortCodeDescription
        ''' column is passed to FormatCodeAndDescription first and SortCodeCode second.
        ''' GroupDescription and DefaultUOMDescription use the same order, while ProductStructure
        ''' passes the code first.
        ''' </summary>
        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        Public ReadOnly Property SortCodeDescription() As String
            Get
                Return (GetProperty(_SortCodeDescriptionProperty))
            End Get
        End Property

        ''' <summary>
        ''' GroupDescription is built in the fetch from the GroupDescription and GroupCode columns,
        ''' so the group's code is available only inside this combined text.
        ''' </summary>
        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
        Public ReadOnly Property GroupDescription() As String
            Get
                Return (GetProperty(_GroupDescriptionProperty))
            End Get
        End Property

        ''' <summary>
        ''' IsActive is a direct copy of its column. Nothing in this class filters out inactive
        ''' products, so GetObject returns them as well.
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value comes from the IsDiminishingStock column. The property and column names
        ''' differ, so a search for the property name will not find the column.
        ''' </summary>
        Private Shared ReadOnly _IsDiminishedStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsDiminishedStock)
        Public ReadOnly Property IsDiminishedStock() As Boolean
            Get
                Return GetProperty(_IsDiminishedStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' AllowSalesPick and the Allow flags that follow are loaded together near the end of the
        ''' fetch. Each is a straight Boolean copy of the column with the same name.
        ''' </summary>
        Private Shared ReadOnly _AllowSalesPickProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSalesPick)
        Public ReadOnly Property AllowSalesPick() As Boolean
            Get
                Return GetProperty(_AllowSalesPickProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Public ReadOnly Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        Public ReadOnly Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Public ReadOnly Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Public ReadOnly Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
        Public ReadOnly Property AllowInventory() As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' StockReplenishmentOption, PostingMethod and BackToBackOrderingMethod are stored after
        ''' ToFriendlyName has been applied. Callers therefore see the converted text, not the raw
        ''' column value.
        ''' </summary>
        Private Shared ReadOnly _StockReplenishmentOptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StockReplenishmentOption)
        Public ReadOnly Property StockReplenishmentOption() As String
            Get
                Return GetProperty(_StockReplenishmentOptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' PrintLabels is loaded in the fetch next to the StopSalesOrders and StopPurchaseOrders
        ''' flags, as a plain copy of its column.
        ''' </summary>
        Private Shared ReadOnly _PrintLabelsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PrintLabels)
        Public ReadOnly Property PrintLabels() As Boolean
            Get
                Return GetProperty(_PrintLabelsProperty)
            End Get
        End Property
        ''' <summary>
        ''' IsSerialTracked and the tracking flags after it describe serial number handling.
        ''' AllowDuplicateSerialNumbers is read from the column AllowDuplicateSerialNo, whose name
        ''' is shorter than the property's.
        ''' </summary>
        Private Shared ReadOnly _IsSerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSerialTracked)
        Public ReadOnly Property IsSerialTracked() As Boolean
            Get
                Return GetProperty(_IsSerialTrackedProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowTrackingOnStockInProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockIn)
        Public ReadOnly Property AllowTrackingOnStockIn() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockInProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowTrackingOnStockOutProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockOut)
        Public ReadOnly Property AllowTrackingOnStockOut() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockOutProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowDuplicateSerialNumbersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDuplicateSerialNumbers)
        Public ReadOnly Property AllowDuplicateSerialNumbers() As Boolean
            Get
                Return GetProperty(_AllowDuplicateSerialNumbersProperty)
            End Get
        End Property

        ''' <summary>
        ''' IsLotTracked pairs with LotUseByDateRequired, which is read from the IsLotUseByDateReqd
        ''' column.
        ''' </summary>
        Private Shared ReadOnly _IsLotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsLotTracked)
        Public ReadOnly Property IsLotTracked() As Boolean
            Get
                Return GetProperty(_IsLotTrackedProperty)
            End Get
        End Property

        Private Shared ReadOnly _LotUseByDateRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotUseByDateRequired)
        Public ReadOnly Property LotUseByDateRequired() As Boolean
            Get
                Return GetProperty(_LotUseByDateRequiredProperty)
            End Get
        End Property

        ''' <summary>
        ''' Remarks, Notes and SalesNotes come from three separate columns and are loaded
        ''' independently, so each can hold different text.
        ''' </summary>
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNegativeStock)
        Public ReadOnly Property AllowNegativeStock() As Boolean
            Get
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' Website is held as the stored text and is not checked or reformatted during the fetch.
        ''' </summary>
        Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Website)
        Public ReadOnly Property Website() As String
            Get
                Return GetProperty(_WebsiteProperty)
            End Get
        End Property

        ''' <summary>
        ''' This text is formatted from the BaseUnitOfMeasureDescription and BaseUnitOfMeasureCode
        ''' columns, so it names only the base unit. The full set of units is in UnitOfMeasure,
        ''' which is loaded from the second result set.
        ''' </summary>
        Private Shared ReadOnly _DefaultUOMDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultUOMDescription)
        Public ReadOnly Property DefaultUOMDescription() As String
            Get
                Return GetProperty(_DefaultUOMDescriptionProperty)
            End Get
        End Property


        Private Shared ReadOnly _SalesNotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesNotes)
        Public ReadOnly Property SalesNotes() As String
            Get
                Return GetProperty(_SalesNotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' CostingMethod keeps the raw column text. PostingMethod, loaded right after it in the
        ''' fetch, is converted with ToFriendlyName.
        ''' </summary>
        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostingMethod)
        Public ReadOnly Property CostingMethod() As String
            Get
                Return (GetProperty(_CostingMethodProperty))
            End Get
        End Property

        ''' <summary>
        ''' The column for PostingMethod is named InventoryPostByMethod, not PostingMethod.
        ''' </summary>
        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostingMethod)
        Public ReadOnly Property PostingMethod() As String
            Get
                Return (GetProperty(_PostingMethodProperty))
            End Get
        End Property

        ''' <summary>
        ''' Mass and Volume are String properties. In the fetch, a unit column and a value column
        ''' are combined into one string by the ToString of the Mass or Volume type.
        ''' </summary>
        Private Shared ReadOnly _MassProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mass)
        Public ReadOnly Property Mass() As String
            Get
                Return GetProperty(_MassProperty)
            End Get
        End Property

        Private Shared ReadOnly _VolumeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Volume)
        Public ReadOnly Property Volume() As String
            Get
                Return GetProperty(_VolumeProperty)
            End Get
        End Property

        ''' <summary>
        ''' BackToBackOrderingMethod is read from the column of the same name and then passed
        ''' through ToFriendlyName.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BackToBackOrderingMethod)
        Public ReadOnly Property BackToBackOrderingMethod() As String
            Get
                Return GetProperty(_BackToBackOrderingMethodProperty)
            End Get
        End Property


        Private Shared ReadOnly _AllowUnitCostEditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowUnitCostEdit)
        Public ReadOnly Property AllowUnitCostEdit() As Boolean
            Get
                Return GetProperty(_AllowUnitCostEditProperty)
            End Get
        End Property

        ''' <summary>
        ''' StopSalesOrders and StopPurchaseOrders are only read here. Nothing in this class acts on
        ''' them.
        ''' </summary>
        Private Shared ReadOnly _StopSalesOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopSalesOrders)
        Public ReadOnly Property StopSalesOrders() As Boolean
            Get
                Return GetProperty(_StopSalesOrdersProperty)
            End Get
        End Property

        Private Shared ReadOnly _StopPurchaseOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopPurchaseOrders)
        Public ReadOnly Property StopPurchaseOrders() As Boolean
            Get
                Return GetProperty(_StopPurchaseOrdersProperty)
            End Get
        End Property


        ''' <summary>
        ''' Each history and list below is built by a shared factory that takes this product's Id,
        ''' and several factories also take True as a second argument. Because the load happens
        ''' inside a getter, the first read of any of them makes a database round trip, so a plain
        ''' property access can be slow or can throw.
        ''' </summary>
        Private Shared ReadOnly _OrdersProperty As PropertyInfo(Of SalesOrderHistory) = RegisterProperty(Of SalesOrderHistory)(Function(c) c.Orders)
        Public ReadOnly Property Orders() As SalesOrderHistory
            Get
                ' Loaded once, on first read. After LoadProperty the field exists, so later reads
                ' return the same object. The history reflects the database at the moment of first
                ' access and is not refreshed while this object lives. The same pattern holds for
                ' each lazily loaded history and list property below.
                If Not FieldManager.FieldExists(_OrdersProperty) Then
                    LoadProperty(_OrdersProperty, SalesOrderHistory.GetObject(Me.Id, True))
                End If

                Return GetProperty(_OrdersProperty)
            End Get
        End Property
        ''' <summary>
        ''' SalesPickHistory follows the same load-once pattern as Orders, keyed by this product's
        ''' Id.
        ''' </summary>
        Private Shared _SalesPickHistoryProperty As PropertyInfo(Of SalesPickHistory) = RegisterProperty(Of SalesPickHistory)(Function(c) c.SalesPickHistory)
        Public ReadOnly Property SalesPickHistory As SalesPickHistory
            Get
                If Not FieldManager.FieldExists(_SalesPickHistoryProperty) Then
                    ' The type is qualified with Enquiry because inside this class the bare name
                    ' SalesPickHistory resolves to this property rather than the type.
                    LoadProperty(_SalesPickHistoryProperty, Enquiry.SalesPickHistory.GetObject(Id, True))
                End If
                Return GetProperty(_SalesPickHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quotes, like Orders, is fetched once with the Id and True and then reused.
        ''' </summary>
        Private Shared ReadOnly _QuotesProperty As PropertyInfo(Of SalesQuoteHistory) = RegisterProperty(Of SalesQuoteHistory)(Function(c) c.Quotes)
        Public ReadOnly Property Quotes() As SalesQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuotesProperty) Then
                    LoadProperty(_QuotesProperty, SalesQuoteHistory.GetObject(Me.Id, True))
                End If

                Return GetProperty(_QuotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Purchase requisitions are looked up by product Id in the same way as the sales
        ''' histories.
        ''' </summary>
        Private Shared ReadOnly _RequisitionsProperty As PropertyInfo(Of PurchaseRequisitionHistory) = RegisterProperty(Of PurchaseRequisitionHistory)(Function(c) c.Requisitions)
        Public ReadOnly Property Requisitions() As PurchaseRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionsProperty) Then
                    LoadProperty(_RequisitionsProperty, PurchaseRequisitionHistory.GetObject(Id, True))
                End If

                Return GetProperty(_RequisitionsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Deliveries and Invoices below each call their own history type's GetObject with the Id
        ''' and True.
        ''' </summary>
        Private Shared ReadOnly _DeliveriesProperty As PropertyInfo(Of SalesDeliveryHistory) = RegisterProperty(Of SalesDeliveryHistory)(Function(c) c.Deliveries)
        Public ReadOnly Property Deliveries() As SalesDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveriesProperty) Then
                    LoadProperty(_DeliveriesProperty, SalesDeliveryHistory.GetObject(Id, True))
                End If

                Return GetProperty(_DeliveriesProperty)
            End Get
        End Property

        Private Shared ReadOnly _InvoicesProperty As PropertyInfo(Of SalesInvoiceHistory) = RegisterProperty(Of SalesInvoiceHistory)(Function(c) c.Invoices)
        Public ReadOnly Property Invoices() As SalesInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoicesProperty) Then
                    LoadProperty(_InvoicesProperty, SalesInvoiceHistory.GetObject(Id, True))
                End If

                Return GetProperty(_InvoicesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Locations calls GetList rather than GetObject and returns a list type. The load-once
        ''' rule is the same.
        ''' </summary>
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of ProductLocationInfoList) = RegisterProperty(Of ProductLocationInfoList)(Function(c) c.Locations)
        Public ReadOnly Property Locations() As ProductLocationInfoList
            Get
                If Not FieldManager.FieldExists(_LocationsProperty) Then
                    LoadProperty(_LocationsProperty, ProductLocationInfoList.GetList(Id, True))
                End If
                Return GetProperty(_LocationsProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProductPrices calls GetStructuredProductList with the Id only and passes no second flag.
        ''' </summary>
        Private Shared ReadOnly _ProductPricesProperty As PropertyInfo(Of ProductPricesInfoList) = RegisterProperty(Of ProductPricesInfoList)(Function(c) c.ProductPrices)
        Public ReadOnly Property ProductPrices() As ProductPricesInfoList
            Get
                If Not FieldManager.FieldExists(_ProductPricesProperty) Then
                    LoadProperty(_ProductPricesProperty, ProductPricesInfoList.GetStructuredProductList(Id))
                End If
                Return GetProperty(_ProductPricesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Financial is fetched on first read with the Id and True and then kept.
        ''' </summary>
        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)
        Public ReadOnly Property Financial() As FinancialInfo
            Get
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Me.Id, True))
                End If

                Return GetProperty(_FinancialProperty)
            End Get
        End Property

        ''' <summary>
        ''' Charts is built by ChartInfo.GetObject from the Id alone.
        ''' </summary>
        Private Shared ReadOnly _ChartsProperty As PropertyInfo(Of ChartInfo) = RegisterProperty(Of ChartInfo)(Function(c) c.Charts)
        Public ReadOnly Property Charts() As ChartInfo
            Get
                If Not FieldManager.FieldExists(_ChartsProperty) Then
                    LoadProperty(_ChartsProperty, ChartInfo.GetObject(Id))
                End If
                Return GetProperty(_ChartsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Suppliers is a list fetched with the Id and True on first read.
        ''' </summary>
        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of SupplierInfoList) = RegisterProperty(Of SupplierInfoList)(Function(c) c.Suppliers)
        Public ReadOnly Property Suppliers() As SupplierInfoList
            Get
                If Not FieldManager.FieldExists(_SuppliersProperty) Then
                    LoadProperty(_SuppliersProperty, SupplierInfoList.GetList(Id, True))
                End If

                Return GetProperty(_SuppliersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Image is set during the fetch rather than lazily, so the photo bytes are read on every
        ''' GetObject call, even if the image is never shown.
        ''' </summary>
        Private Shared ReadOnly _ImageProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Image)
        Public ReadOnly Property Image() As Byte()
            Get
                Return GetProperty(_ImageProperty)
            End Get
        End Property

        ''' <summary>
        ''' The unit list is built from the reader passed to GetList, not by its own query, so it
        ''' can be filled only inside DataPortal_Fetch while that reader is open.
        ''' </summary>
        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of UnitOfMeasureInfoList) = RegisterProperty(Of UnitOfMeasureInfoList)(Function(c) c.UnitOfMeasure)
        ''' <summary>
        ''' Gets the unit Of measure.
        ''' </summary>
        ''' <value>The product unit Of measure object.</value>
        Public ReadOnly Property UnitOfMeasure As UnitOfMeasureInfoList
            Get
                ' Filled during the fetch from the second result set, not lazily, so it needs no
                ' further database call.
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property


        ''' <summary>
        ''' CreatedOn and LastModifiedOn hold text that joins a user name and a short date, not
        ''' DateTime values, so they cannot be sorted or compared as dates.
        ''' </summary>
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As String
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As String
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property ChangeLog As String
            Get
                ' This value is never cached. Each read runs a new ChangeLogInfoList query and
                ' builds the log newest first, so callers that need it more than once should keep
                ' the result.
                Return ChangeLogInfoList.GetList(Me.Id, True).GetLog(ChangeLogInfoList.ChangeLogOrder.Descending)
            End Get
        End Property


        ''' <summary>
        ''' Products is the only lazily loaded list that is processed after loading. The getter
        ''' shows how and when.
        ''' </summary>
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of StructuredProductProductInfoList) = RegisterProperty(Of StructuredProductProductInfoList)(Function(c) c.Products)
        Public ReadOnly Property Products As StructuredProductProductInfoList
            Get
                If Not FieldManager.FieldExists(_ProductsProperty) Then
                    LoadProperty(_ProductsProperty, StructuredProductProductInfoList.GetList(Id))
                    ' GenerateProductDetails runs only on the first read, straight after the list
                    ' is loaded. Later reads return the already processed list without calling it
                    ' again. ReadProperty is used here because it skips the read-authorization
                    ' check that GetProperty applies.
                    ReadProperty(_ProductsProperty).GenerateProductDetails(Me, True)
                End If
                Return GetProperty(_ProductsProperty)
            End Get
        End Property
        ''' <summary>
        ''' ProductStructureDetail is the only lazily loaded value whose cached copy can be replaced
        ''' after the first read.
        ''' </summary>
        Private Shared ReadOnly _ProductStructureDetailProperty As PropertyInfo(Of ProductStructureDetailInfo) = RegisterProperty(Of ProductStructureDetailInfo)(Function(c) c.ProductStructureDetail)
        Public ReadOnly Property ProductStructureDetail As ProductStructureDetailInfo
            Get
                ' Reloads when nothing is cached or the cached detail's Id differs from
                ' ProductStructureId, so the detail returned always matches the structure loaded
                ' at fetch time. An Id mismatch causes a fresh database read on that access.
                If Not FieldManager.FieldExists(_ProductStructureDetailProperty) OrElse ReadProperty((_ProductStructureDetailProperty)).Id <> ProductStructureId Then
                    LoadProperty(_ProductStructureDetailProperty, ProductStructureDetailInfo.GetObject(ProductStructureId))
                End If
                Return GetProperty(_ProductStructureDetailProperty)
            End Get
        End Property
        ''' <summary>
        ''' Documents is keyed by the DocumentFolder text rather than by this product's Id.
        ''' </summary>
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)
        Public ReadOnly Property Documents As DocumentInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    ' Depends on DocumentFolder, which is set during the fetch, so the list
                    ' follows the folder stored for this product when it was loaded.
                    LoadProperty(_DocumentsProperty, DocumentInfoList.GetList(DocumentFolder))
                End If

                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' DocumentFolder is loaded from its column in the fetch. The Documents getter reads it
        ''' instead of querying the folder itself.
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Public ReadOnly Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property


        ''' <summary>
        ''' DocumentStore is fetched by the Id together with a Type argument, which the getter
        ''' qualifies explicitly.
        ''' </summary>
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)
        Public ReadOnly Property DocumentStore As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' The Global-qualified type is the StructuredProduct in the Inventory
                    ' namespace, not this enquiry class of the same name. An unqualified
                    ' StructuredProduct here would resolve to this class.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList.GetList(Id, GetType(Global.Calvefen.Vision.Platform.Inventory.StructuredProduct)))
                End If

                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property
        ''' <summary>
        ''' Pictures uses the same Id and Type pair as DocumentStore, and is loaded once on first
        ''' read.
        ''' </summary>
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureInfoList) = RegisterProperty(Of PictureInfoList)(Function(c) c.Pictures)
        Public ReadOnly Property Pictures As PictureInfoList
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    ' As with DocumentStore, the Global-qualified Inventory StructuredProduct type
                    ' is passed, not this enquiry class.
                    LoadProperty(_PicturesProperty, PictureInfoList.GetList(Id, GetType(Global.Calvefen.Vision.Platform.Inventory.StructuredProduct)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProductStructure is display text built with the code first, then the description.
        ''' ProductStructureId holds the numeric key.
        ''' </summary>
        Private Shared ReadOnly _ProductStructureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductStructure)
        Public ReadOnly Property ProductStructure() As String
            Get
                Return (GetProperty(_ProductStructureProperty))
            End Get
        End Property

        ''' <summary>
        ''' The activity, case file and service histories below each take only the Id, with no
        ''' second flag.
        ''' </summary>
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistoryStructuredProduct) = RegisterProperty(Of ActivityHistoryStructuredProduct)(Function(c) c.ActivityHistory)
        Public ReadOnly Property ActivityHistory As ActivityHistoryStructuredProduct
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    LoadProperty(_ActivityHistoryProperty, ActivityHistoryStructuredProduct.GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistoryStructuredProduct) = RegisterProperty(Of CaseFileHistoryStructuredProduct)(Function(c) c.CaseFileHistory)
        Public ReadOnly Property CaseFileHistory As CaseFileHistoryStructuredProduct
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    LoadProperty(_CaseFileHistoryProperty, CaseFileHistoryStructuredProduct.GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceHistoryProperty As PropertyInfo(Of ServiceHistoryStructuredProduct) = RegisterProperty(Of ServiceHistoryStructuredProduct)(Function(c) c.ServiceHistory)
        Public ReadOnly Property ServiceHistory As ServiceHistoryStructuredProduct
            Get
                If Not FieldManager.FieldExists(_ServiceHistoryProperty) Then
                    LoadProperty(_ServiceHistoryProperty, ServiceHistoryStructuredProduct.GetObject(Id))
                End If

                Return GetProperty(_ServiceHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' MovementHistory is fetched with the Id and True on first read and then kept.
        ''' </summary>
        Private Shared ReadOnly _MovementHistoryProperty As PropertyInfo(Of MovementHistory) = RegisterProperty(Of MovementHistory)(Function(c) c.MovementHistory)
        Public ReadOnly Property MovementHistory As MovementHistory
            Get
                If Not FieldManager.FieldExists(_MovementHistoryProperty) Then
                    ' Qualified with Enquiry because inside this class the bare name
                    ' MovementHistory resolves to this property, not the type.
                    LoadProperty(_MovementHistoryProperty, Enquiry.MovementHistory.GetObject(Id, True))
                End If
                Return GetProperty(_MovementHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field is named _SavedTransactionsProperty while the property is
        ''' SavedTransactionsHistory. The lambda ties the registration to the property's name, not
        ''' the field's.
        ''' </summary>
        Private Shared ReadOnly _SavedTransactionsProperty As PropertyInfo(Of ProductSavedTransactionHistory) = RegisterProperty(Of ProductSavedTransactionHistory)(Function(c) c.SavedTransactionsHistory)
        Public ReadOnly Property SavedTransactionsHistory As ProductSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                    LoadProperty(_SavedTransactionsProperty, ProductSavedTransactionHistory.GetObject(Id, True))
                End If
                Return GetProperty(_SavedTransactionsProperty)
            End Get
        End Property
        ''' <summary>
        ''' Reminders are fetched with the Id paired with ReminderType.StructuredProduct, rather
        ''' than with the Id alone.
        ''' </summary>
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of Common.Enquiry.ReminderInfoList) = RegisterProperty(Of Common.Enquiry.ReminderInfoList)(Function(c) c.Reminders)
        Public ReadOnly Property Reminders As Common.Enquiry.ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    LoadProperty(_RemindersProperty, Common.Enquiry.ReminderInfoList.GetList(Id, ReminderType.StructuredProduct))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property
        ''' <summary>
        ''' Notes is loaded in the fetch from the Notes column, separately from Remarks and
        ''' SalesNotes.
        ''' </summary>
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field is _StocktakeHistoryProperty, but the registration names the property
        ''' Stocktakes.
        ''' </summary>
        Private Shared ReadOnly _StocktakeHistoryProperty As PropertyInfo(Of StocktakeHistory) = RegisterProperty(Of StocktakeHistory)(Function(c) c.Stocktakes)
        Public ReadOnly Property Stocktakes As StocktakeHistory
            Get
                If Not FieldManager.FieldExists(_StocktakeHistoryProperty) Then
                    LoadProperty(_StocktakeHistoryProperty, StocktakeHistory.GetObject(Id, True))
                End If
                Return GetProperty(_StocktakeHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' StockTransfers is registered under its property name and loaded once with the Id.
        ''' </summary>
        Private Shared ReadOnly _StockTransferHistoryProperty As PropertyInfo(Of StructuredProductStockTransferHistory) = RegisterProperty(Of StructuredProductStockTransferHistory)(Function(c) c.StockTransfers)
        Public ReadOnly Property StockTransfers As StructuredProductStockTransferHistory
            Get
                If Not FieldManager.FieldExists(_StockTransferHistoryProperty) Then
                    LoadProperty(_StockTransferHistoryProperty, StructuredProductStockTransferHistory.GetObject(Id))
                End If
                Return GetProperty(_StockTransferHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' ServiceActions follows the same pattern, using
        ''' StructureProductServiceActionHistory.GetObject with the Id.
        ''' </summary>
        Private Shared ReadOnly _ServiceActionHistoryProperty As PropertyInfo(Of StructureProductServiceActionHistory) = RegisterProperty(Of StructureProductServiceActionHistory)(Function(c) c.ServiceActions)
        Public ReadOnly Property ServiceActions As StructureProductServiceActionHistory
            Get
                If Not FieldManager.FieldExists(_ServiceActionHistoryProperty) Then
                    LoadProperty(_ServiceActionHistoryProperty, StructureProductServiceActionHistory.GetObject(Id))
                End If
                Return GetProperty(_ServiceActionHistoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' The manufacture issue and manufacture order histories below each take only the Id and
        ''' are loaded once.
        ''' </summary>
        Private Shared ReadOnly _ManufactureIssueHistoryProperty As PropertyInfo(Of StructuredProductManufactureIssueHistory) = RegisterProperty(Of StructuredProductManufactureIssueHistory)(Function(c) c.ManufactureIssueHistory)
        Public ReadOnly Property ManufactureIssueHistory As StructuredProductManufactureIssueHistory
            Get
                If Not FieldManager.FieldExists(_ManufactureIssueHistoryProperty) Then
                    LoadProperty(_ManufactureIssueHistoryProperty, StructuredProductManufactureIssueHistory.GetObject(Id))
                End If
                Return GetProperty(_ManufactureIssueHistoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _ManufactureOrderHistoryProperty As PropertyInfo(Of StructuredProductManufactureOrderHistory) = RegisterProperty(Of StructuredProductManufactureOrderHistory)(Function(c) c.ManufactureOrderHistory)
        Public ReadOnly Property ManufactureOrderHistory As StructuredProductManufactureOrderHistory
            Get
                If Not FieldManager.FieldExists(_ManufactureOrderHistoryProperty) Then
                    LoadProperty(_ManufactureOrderHistoryProperty, StructuredProductManufactureOrderHistory.GetObject(Id))
                End If
                Return GetProperty(_ManufactureOrderHistoryProperty)
            End Get
        End Property
#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Because the refresh runs in the constructor, an exception from RefreshTaxList stops the
        ''' object from being created before any product data is read.
        ''' </summary>
        Private Sub New()
            ' Runs for every instance the data portal creates, before DataPortal_Fetch, so every
            ' fetch also refreshes the tax list. The constructor is private, so GetObject is the
            ' only way to get an instance.
            Core.Transaction.TaxEngine.RefreshTaxList(True)
        End Sub

        ''' <summary>
        ''' Fetches through the data portal and throws DoesNotExistException when no product has
        ''' this Id.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As StructuredProduct
            ' SingleCriteria wraps the Id. DataPortal.Fetch creates the instance through the
            ' private constructor and calls the DataPortal_Fetch overload that accepts this
            ' criteria type, so the two signatures must match.
            Return DataPortal.Fetch(Of StructuredProduct)(New SingleCriteria(Of StructuredProduct, Integer)(Id))
        End Function

#End Region

#Region " Data Access by DataPortal "

        ''' <summary>
        ''' Reads only the first row of the first result set into the summary properties, then the
        ''' units of measure from the next result set.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StructuredProduct, Integer))
            ' The nested Using blocks dispose the reader, command and connection in reverse order
            ' of creation, so the reader is closed before its connection.
            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The command is created on the connection held by the connection manager. That
                ' manager is disposed by the outer Using, so the command and reader must not be
                ' kept after this method returns.
                Using command = connection.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    ' The procedure must return the summary row as its first result set and the
                    ' units of measure as its second, in that order.
                    command.CommandText = "[ic].[getStructuredProductSummary]"
                    ' AddWithValue takes the parameter type from criteria.Value, an Integer, so
                    ' the parameter is sent as an int.
                    command.Parameters.AddWithValue("@StructuredProductId", criteria.Value)

                    ' Every column below is read by name through the wrapper, so the procedure's
                    ' column order does not matter, but each name used must exist in the first
                    ' result set.
                    Using reader = New ExtendedSafeDataReader(command.ExecuteReader())
                        With reader
                            ' No row means the Id matched no product. The fetch throws instead of
                            ' returning an empty object, so GetObject never yields a blank
                            ' product.
                            If .Read() = False Then
                                ' The exception is given this enquiry class's type, not the
                                ' Inventory StructuredProduct type that DocumentStore and Pictures
                                ' pass.
                                Throw New Exception.DoesNotExistException(GetType(StructuredProduct))
                            End If

                            ' Only this first row is read. Any further rows in the summary set are
                            ' skipped when NextResult moves to the second set.
                            LoadProperty(_IdProperty, .GetInteger("StructuredProductId"))
                            LoadProperty(_ProductStructureIdProperty, .GetInteger("ProductStructureId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_CostingMethodProperty, .GetString("CostingMethod"))
                            ' Stored as display text produced by ToFriendlyName, so the raw column
                            ' value is not kept on this object.
                            LoadProperty(_PostingMethodProperty, .GetString("InventoryPostByMethod").ToFriendlyName())
                            LoadProperty(_IsDiminishedStockProperty, .GetBoolean("IsDiminishingStock"))
                            LoadProperty(_IsSerialTrackedProperty, .GetBoolean("IsSerialTracked"))
                            LoadProperty(_AllowDuplicateSerialNumbersProperty, .GetBoolean("AllowDuplicateSerialNo"))
                            LoadProperty(_AllowTrackingOnStockInProperty, .GetBoolean("AllowTrackingOnStockIn"))
                            LoadProperty(_AllowTrackingOnStockOutProperty, .GetBoolean("AllowTrackingOnStockOut"))
                            LoadProperty(_IsLotTrackedProperty, .GetBoolean("IsLotTracked"))
                            LoadProperty(_LotUseByDateRequiredProperty, .GetBoolean("IsLotUseByDateReqd"))
                            ' Remarks, Notes and SalesNotes are read from three separate columns
                            ' in consecutive calls.
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_SalesNotesProperty, .GetString("SalesNotes"))
                            LoadProperty(_AllowNegativeStockProperty, .GetBoolean("AllowNegativeStock"))
                            LoadProperty(_WebsiteProperty, .GetString("Website"))
                            ' DocumentFolder must be loaded here, because the Documents getter
                            ' depends on it and does no reading of its own.
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            ' The structure is stored as one formatted string. Its code and
                            ' description are not kept separately.
                            LoadProperty(_ProductStructureProperty, CommonCommands.FormatCodeAndDescription(.GetString("StructureCode"), .GetString("StructureDescription")))
                            ' The SortCodeDescription column is passed first and SortCodeCode
                            ' second, which is the reverse of the code-then-description order used
                            ' for ProductStructure on the line above.
                            LoadProperty(_SortCodeDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("SortCodeDescription"), .GetString("SortCodeCode")))
                            LoadProperty(_GroupDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("GroupDescription"), .GetString("GroupCode")))
                            LoadProperty(_DefaultUOMDescriptionProperty, CommonCommands.FormatCodeAndDescription(.GetString("BaseUnitOfMeasureDescription"), .GetString("BaseUnitOfMeasureCode")))
                            ' Mass and Volume are kept as formatted text built from the unit and
                            ' value columns. Callers get display strings, not numbers they can
                            ' calculate with.
                            LoadProperty(_MassProperty, New Mass() With {.Measure = reader.GetEnum(Of MassUnit)("MassUnitId"), .Value = reader.GetDecimal("MassValue")}.ToString())
                            ' VolumeUnitId is converted to the VolumeUnit enumeration by GetEnum,
                            ' then combined with VolumeValue and formatted by ToString, in the
                            ' same way as Mass.
                            LoadProperty(_VolumeProperty, New Volume() With {.Measure = reader.GetEnum(Of VolumeUnit)("VolumeUnitId"), .Value = reader.GetDecimal("VolumeValue")}.ToString())
                            ' TryCast yields Nothing when the Photo column is DBNull or not a byte
                            ' array, so Image may be Nothing.
                            LoadProperty(_ImageProperty, TryCast(.GetValue("Photo"), Byte()))
                            LoadProperty(_AllowUnitCostEditProperty, .GetBoolean("AllowUnitCostEdit"))

                            ' Gives text of the form "<CreatedBy> - <short date>". The "d" format
                            ' follows the culture current at fetch time, and the text does not
                            ' change once loaded.
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            ' This uses the same format as CreatedOn, built from the
                            ' LastModifiedBy and LastModifiedOn columns. Only the short date is
                            ' kept, so the time of day is lost.
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))
                            ' The column value is converted by ToFriendlyName before it is stored,
                            ' as with PostingMethod and StockReplenishmentOption.
                            LoadProperty(_BackToBackOrderingMethodProperty, .GetString("BackToBackOrderingMethod").ToFriendlyName())
                            LoadProperty(_AllowUnitCostEditProperty, .GetBoolean("AllowUnitCostEdit"))
                            LoadProperty(_AllowSalesPickProperty, .GetBoolean("AllowSalesPick"))
                            LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                            LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                            LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                            LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                            LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
                            LoadProperty(_StockReplenishmentOptionProperty, .GetString("StockReplenishmentOption").ToFriendlyName())
                            LoadProperty(_PrintLabelsProperty, .GetBoolean("PrintLabels"))
                            LoadProperty(_StopSalesOrdersProperty, .GetBoolean("StopSalesOrders"))
                            LoadProperty(_StopPurchaseOrdersProperty, .GetBoolean("StopPurchaseOrders"))

                            ' The stored procedure returns two result sets. The summary row must
                            ' be fully consumed before moving on, because
                            ' UnitOfMeasureInfoList.GetList reads the second set from this same
                            ' reader. Moving that call above NextResult would hand it the summary
                            ' set instead.
                            .NextResult()

                            ' UnitOfMeasure is the only collection filled during the fetch. Every
                            ' other history and list on this class is loaded on demand.
                            LoadProperty(_UnitOfMeasureProperty, UnitOfMeasureInfoList.GetList(reader))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' As an ordinary field of a serializable class, this cache is serialized along with the
        ''' object.
        ''' </summary>
        Private _customViewData As New Dictionary(Of String, DataSet)

        ''' <summary>
        ''' Part of ICustomViewData. The data for each view comes from CustomView.GetCustomViewData
        ''' with this product's Id.
        ''' </summary>
        Public Function GetCustomViewData(ByVal info As Admin.ExternalDataViewerInfo) As DataSet Implements ICustomViewData.GetCustomViewData
            ' Results are cached by view name only. The first call for a name fetches the data,
            ' and every later call with that name returns the same DataSet, even if other fields
            ' of info differ. Entries are never removed, so they last as long as this object.
            If Not _customViewData.ContainsKey(info.Name) Then
                ' info.Name is the dictionary key. The default string comparer is ordinal and
                ' case-sensitive, so names "Stock" and "stock" are fetched and cached as two
                ' separate entries. A Nothing info fails at info.Name, and a Nothing Name fails in
                ' ContainsKey.
                _customViewData.Add(info.Name, CustomView.GetCustomViewData(info, Id))
            End If
            ' The value is read back through the indexer rather than taken from the Add call, so
            ' the first call and all later calls return the same cached DataSet instance.
            Return _customViewData(info.Name)
        End Function
#End Region

    End Class

End Namespace
