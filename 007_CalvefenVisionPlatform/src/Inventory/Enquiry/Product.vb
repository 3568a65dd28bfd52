' Loads a read-only snapshot of one inventory product for display on enquiry screens. GetObject
' passes an Id to the CSLA data portal, which creates the object through the private constructor
' and then runs DataPortal_Fetch. That method reads one summary row from a stored procedure, turns
' several columns into ready-made display strings, and reads four more result sets into child
' lists. Many other child lists and histories are not read then: each property getter loads its
' own list the first time it is read and keeps it in the CSLA field manager for later reads.
' Custom view DataSets are cached per view name in a dictionary held by the instance.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Read-only CSLA business object, marked Serializable so the data portal can serialize it
    ''' across tiers. Through ICustomViewData, an external data viewer can request DataSets scoped
    ''' to this product's Id.
    ''' </summary>
    <Serializable()>
    Public Class Product : Inherits CalvefenReadOnlyBase(Of Product) : Implements Calvefen.Vision.Platform.Enquiry.ICustomViewData

#Region " Business Methods "

        ''' <summary>
        ''' Gets the Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Returns the ProductId column, which DataPortal_Fetch loads first. The lazily
                ' loaded histories and lists below pass this value as their key, except Documents.
                ' On an instance that was never fetched it holds the Integer default, zero.
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' CSLA takes the property name from the lambda, so the registration follows a rename of
        ''' the property. Every field in the class is registered this way.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Gets the Code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                ' Raw Code column from the summary row. FullName combines it with Description.
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        ''' <summary>
        ''' Gets the Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Gets the ExtendedDescription
        ''' </summary>
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)

        ''' <summary>
        ''' Computed on each read rather than stored in the field manager, so it needs no loading
        ''' and no registration.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                ' A product with description Bolt and code B10 gives "Bolt (B10)". If both fields
                ' are empty the result is " ()".
                Return String.Format("{0} ({1})", Description, Code)
            End Get
        End Property

        ''' <summary>
        ''' Gets the SortCode
        ''' </summary>
        Public ReadOnly Property SortCodeDescription() As String
            Get
                ' Holds text that DataPortal_Fetch has already built: the sort code's description
                ' followed by its code in brackets. Neither part is kept separately on this
                ' object.
                Return GetProperty(_SortCodeDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)

        ''' <summary>
        ''' Gets the Group
        ''' </summary>
        Public ReadOnly Property GroupDescription() As String
            Get
                ' Built the same way as SortCodeDescription, from the group description and group
                ' code columns.
                Return GetProperty(_GroupDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)

        ''' <summary>
        ''' Gets Whether the Product Is Active
        ''' </summary>
        Public ReadOnly Property IsActive() As Boolean
            Get
                ' Loaded straight from the IsActive column of the summary row.
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)

        ''' <summary>
        ''' Gets Whether the Product Is Diminishing Stock
        ''' </summary>
        Public ReadOnly Property IsDiminishedStock() As Boolean
            Get
                ' Read from the IsDiminishingStock column. The property name differs from the
                ' column name, so search for the column text when tracing this value back to the
                ' stored procedure.
                Return GetProperty(_IsDiminishedStockProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsDiminishedStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsDiminishedStock)

        ''' <summary>
        ''' Gets if Product IsSerialTracked
        ''' </summary>
        Public ReadOnly Property IsSerialTracked() As Boolean
            Get
                ' Loaded from the IsSerialTracked column. It sits beside the stock-in, stock-out
                ' and duplicate-serial flags that follow, which come from their own columns.
                Return GetProperty(_IsSerialTrackedProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsSerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSerialTracked)

        ''' <summary>
        ''' Gets Whether to allow tracking on stock in
        ''' </summary>
        Public ReadOnly Property AllowTrackingOnStockIn() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockInProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowTrackingOnStockInProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockIn)

        ''' <summary>
        ''' Gets Whether to allow tracking on stock out
        ''' </summary>
        Public ReadOnly Property AllowTrackingOnStockOut() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockOutProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowTrackingOnStockOutProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockOut)


        ''' <summary>
        ''' Gets Whether to allow duplicate serial numbers
        ''' </summary>
        Public ReadOnly Property AllowDuplicateSerialNumbers() As Boolean
            Get
                ' Loaded from the AllowDuplicateSerialNo column, whose name is shortened compared
                ' with the property.
                Return GetProperty(_AllowDuplicateSerialNumbersProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowDuplicateSerialNumbersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDuplicateSerialNumbers)

        ''' <summary>
        ''' Gets Whether the Product is lot tracked
        ''' </summary>
        Public ReadOnly Property IsLotTracked() As Boolean
            Get
                ' Loaded from the IsLotTracked column.
                Return GetProperty(_IsLotTrackedProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsLotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsLotTracked)

        ''' <summary>
        ''' Gets Whether a use by date is required for lots of the Product
        ''' </summary>
        Public ReadOnly Property LotUseByDateRequired() As Boolean
            Get
                ' Loaded from the IsLotUseByDateReqd column.
                Return GetProperty(_LotUseByDateRequiredProperty)
            End Get
        End Property
        Private Shared ReadOnly _LotUseByDateRequiredProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotUseByDateRequired)

        ''' <summary>
        ''' Remarks.
        ''' </summary>
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)

        ''' <summary>
        ''' Gets Whether the Company allows negative stock
        ''' </summary>
        Public ReadOnly Property AllowNegativeStock() As Boolean
            Get
                ' Loaded from the AllowNegativeStock column of this product's summary row, so it
                ' reflects whatever the stored procedure returns for this product.
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNegativeStock)

        ''' <summary>
        ''' Gets the Back To Back Ordering Method
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingMethod() As String
            Get
                ' Display text made by passing the BackToBackOrderingMethod column through the
                ' ToFriendlyName extension. Code that must branch on the method should use
                ' BackToBackOrderingMethodID rather than compare this string.
                Return GetProperty(_BackToBackOrderingMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BackToBackOrderingMethod)

        ''' <summary>
        ''' Gets the Back To Back Ordering Method
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingMethodID() As Enumerations.BackToBackOrderingMethod
            Get
                ' Enum value read from the separate BackToBackOrderingMethodId column of the same
                ' row as the text version.
                Return GetProperty(_BackToBackOrderingMethodIDProperty)
            End Get
        End Property
        Private Shared ReadOnly _BackToBackOrderingMethodIDProperty As PropertyInfo(Of Enumerations.BackToBackOrderingMethod) = RegisterProperty(Of Enumerations.BackToBackOrderingMethod)(Function(c) c.BackToBackOrderingMethodID)

        ''' <summary>
        ''' Gets the Website
        ''' </summary>
        Public ReadOnly Property Website() As String
            Get
                Return GetProperty(_WebsiteProperty)
            End Get
        End Property
        Private Shared ReadOnly _WebsiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Website)

        ''' <summary>
        ''' Gets the Default UnitOfMeasure 
        ''' </summary>
        Public ReadOnly Property DefaultUOMDescription() As String
            Get
                ' Base unit of measure, stored as its description followed by its code in
                ' brackets, built in DataPortal_Fetch.
                Return GetProperty(_DefaultUOMDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DefaultUOMDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultUOMDescription)

        ''' <summary>
        ''' Gets Associated Documents
        ''' </summary>
        Public ReadOnly Property Documents() As DocumentInfoList
            Get
                ' The first read loads the document list using the folder path in DocumentFolder
                ' and stores it. FieldExists is then true, so later reads return the same list
                ' without fetching again. The list is never refreshed, even if DocumentFolder
                ' changes.
                If Not FieldManager.FieldExists(_DocumentsProperty) Then
                    LoadProperty(_DocumentsProperty, DocumentInfoList(Of DocumentInfoList).GetList(DocumentFolder))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentInfoList) = RegisterProperty(Of DocumentInfoList)(Function(c) c.Documents)

        ''' <summary>
        ''' Gets the DocumentFolder
        ''' </summary>
        Public ReadOnly Property DocumentFolder() As String
            Get
                ' Filled during the fetch. Documents uses it as the key for its list, so it must
                ' be loaded before Documents is first read.
                Return GetProperty(_DocumentFolderProperty)
            End Get
        End Property
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)

        ''' <summary>
        ''' Gets the Notes
        ''' </summary>
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        ''' Gets the Sales Notes
        ''' </summary>
        Public ReadOnly Property SalesNotes() As String
            Get
                Return GetProperty(_SalesNotesProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesNotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesNotes)

        ''' <summary>
        ''' Gets the costing method code
        ''' </summary>
        Public ReadOnly Property CostingMethod() As String
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostingMethod)

        ''' <summary>
        ''' Gets the posting method
        ''' </summary>
        Public ReadOnly Property PostingMethod() As String
            Get
                ' Display text made by passing the InventoryPostByMethod column through
                ' ToFriendlyName. The column name differs from the property name.
                Return GetProperty(_PostingMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostingMethod)

        ''' <summary>
        ''' Gets the mass
        ''' </summary>
        Public ReadOnly Property Mass() As String
            Get
                ' Stored as text. DataPortal_Fetch builds a Mass from the unit and value columns
                ' and keeps only its ToString result, so the number and the unit cannot be read
                ' separately from this object.
                Return GetProperty(_MassProperty)
            End Get
        End Property
        Private Shared ReadOnly _MassProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mass)

        ''' <summary>
        ''' Gets the volume
        ''' </summary>
        Public ReadOnly Property Volume() As String
            Get
                ' Stored as text in the same way as Mass, built from the volume unit and volume
                ' value columns.
                Return GetProperty(_VolumeProperty)
            End Get
        End Property
        Private Shared ReadOnly _VolumeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Volume)

        ''' <summary>
        ''' Gets AllowUnitCostEdit
        ''' </summary>
        Public ReadOnly Property AllowUnitCostEdit() As Boolean
            Get
                Return GetProperty(_AllowUnitCostEditProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowUnitCostEditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowUnitCostEdit)

        ''' <summary>
        ''' Gets PrintLabels
        ''' </summary>
        Public ReadOnly Property PrintLabels() As Boolean
            Get
                Return GetProperty(_PrintLabelsProperty)
            End Get
        End Property
        Private Shared ReadOnly _PrintLabelsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PrintLabels)

        ''' <summary>
        ''' Gets Whether sales pick is allowed
        ''' </summary>
        Public ReadOnly Property AllowSalesPick() As Boolean
            Get
                Return GetProperty(_AllowSalesPickProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowSalesPickProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSalesPick)

        ''' <summary>
        ''' Gets whether the product is a gift card
        ''' </summary>
        Public ReadOnly Property IsGiftCard() As Boolean
            Get
                Return GetProperty(_IsGiftCardProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsGiftCardProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsGiftCard)

        ''' <summary>
        ''' Gets whether to allow purchases
        ''' </summary>
        Public ReadOnly Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)

        ''' <summary>
        ''' Gets whether to allow sales
        ''' </summary>
        Public ReadOnly Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)

        ''' <summary>
        ''' Gets whether to allow jobs
        ''' </summary>
        Public ReadOnly Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)

        ''' <summary>
        ''' Gets whether to allow service
        ''' </summary>
        Public ReadOnly Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)

        ''' <summary>
        ''' Gets whether to allow inventory
        ''' </summary>
        Public ReadOnly Property AllowInventory() As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)

        ''' <summary>
        ''' Gets whether to stop purchase orders
        ''' </summary>
        Public ReadOnly Property StopPurchaseOrders() As Boolean
            Get
                Return GetProperty(_StopPurchaseOrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _StopPurchaseOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopPurchaseOrders)

        ''' <summary>
        ''' Gets whether to stop sales
        ''' </summary>
        Public ReadOnly Property StopSaleOrders() As Boolean
            Get
                Return GetProperty(_StopSaleOrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _StopSaleOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopSaleOrders)

        ''' <summary>
        ''' Gets the product to replace  current product if inactive
        ''' </summary>
        Public ReadOnly Property ReplacementProductDescription() As String
            Get
                ' Built only when the fetch finds a replacement product. The code comes first and
                ' the description follows in brackets, the reverse of the sort code and group
                ' fields: code R2 and description Washer give "R2 (Washer)". Without a replacement
                ' it is never loaded and returns the registered default.
                Return GetProperty(_ReplacementProductDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReplacementProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ReplacementProductDescription)

        ''' <summary>
        ''' Gets Whether an note should appear when an inactive product is selected prompting a user to use a replacement product instead.
        ''' </summary>
        Public ReadOnly Property ReplacementProductPrompt() As Boolean
            Get
                ' Loaded only in the same replacement branch, so it stays False for a product with
                ' no replacement whatever the prompt column holds.
                Return GetProperty(_ReplacementProductPromptProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReplacementProductPromptProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReplacementProductPrompt)

        ''' <summary>
        ''' Gets the description of the product to source from in manufacturing. This will be used to create allocation records for this product.
        ''' </summary>
        Public ReadOnly Property SourceFromProductDescription() As String
            Get
                ' Loaded only when the summary row has a source-from product description. It is
                ' formatted as code, then description in brackets, like the replacement field.
                Return GetProperty(_SourceFromProductDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceFromProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceFromProductDescription)

        ''' <summary>
        ''' Gets the Manufacturing Method e.g ByUnitOfMeasure or ByRatio
        ''' </summary>
        Public ReadOnly Property SourceFromProductMethodChoice() As String
            Get
                ' Raw SourceFromProductChoice column text, loaded only in the source-from branch.
                ' Unlike the posting, ordering and replenishment fields, no ToFriendlyName
                ' conversion is applied.
                Return GetProperty(_SourceFromProductMethodChoiceProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceFromProductMethodChoiceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceFromProductMethodChoice)

        ''' <summary>
        ''' Determines wether manufacturing is ByRatio or ByUnitOfMeasure e.g. ByRatio = ratio between SourceFromProductUnitOfMeasure and ProductUnitOfMeasure
        ''' </summary>
        Public ReadOnly Property SourceFromProductRatioMethod() As String
            Get
                ' Raw SourceFromProductRatioMethod column text, loaded only in the source-from
                ' branch.
                Return GetProperty(_SourceFromProductRatioMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceFromProductRatioMethodProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceFromProductRatioMethod)


        ''' <summary>
        ''' Gets ratio used to manufacture this product from the SourceFromProduct
        ''' </summary>
        Public ReadOnly Property SourceFromProductRatio() As String
            Get
                ' Whenever a source-from product exists this is an "N to 1 ratio" string.
                ' DataPortal_Fetch takes N from the stored ratio, or derives it from the two units
                ' of measure when no ratio is stored.
                Return GetProperty(_SourceFromProductRatioProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceFromProductRatioProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceFromProductRatio)

        ''' <summary>
        ''' Method by which a product can be reordered
        ''' </summary>
        Public ReadOnly Property StockReplenishmentOption() As String
            Get
                ' Display text made by passing the StockReplenishmentOption column through
                ' ToFriendlyName.
                Return GetProperty(_StockReplenishmentOptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _StockReplenishmentOptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StockReplenishmentOption)

#Region " Child Lists "


        ''' <summary>
        ''' Lazy-load pattern shared by the histories below. On the first read the getter asks the
        ''' field manager whether the field is loaded; if not, it fetches the list for this
        ''' product's Id and stores it with LoadProperty, so later reads reuse that instance. The
        ''' stored list is never refreshed, so a caller that needs current data must fetch a new
        ''' Product.
        ''' </summary>
        Public ReadOnly Property TransactionHistory() As TransactionHistory
            Get
                If Not FieldManager.FieldExists(_TransactionHistoryProperty) Then
                    ' The shared generic GetObject on the base class is closed over the history
                    ' type. Each history fetch therefore differs only in its type argument and the
                    ' Id it passes.
                    LoadProperty(_TransactionHistoryProperty, Core.CalvefenGeneralBusinessBase(Of TransactionHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_TransactionHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionHistoryProperty As PropertyInfo(Of TransactionHistory) = RegisterProperty(Of TransactionHistory)(Function(c) c.TransactionHistory)

        ''' <summary>
        ''' Movement history, using the same lazy pattern and Id key as TransactionHistory.
        ''' </summary>
        Public ReadOnly Property MovementHistory() As MovementHistory
            Get
                If Not FieldManager.FieldExists(_MovementHistoryProperty) Then
                    LoadProperty(_MovementHistoryProperty, Core.CalvefenGeneralBusinessBase(Of MovementHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_MovementHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _MovementHistoryProperty As PropertyInfo(Of MovementHistory) = RegisterProperty(Of MovementHistory)(Function(c) c.MovementHistory)

        ''' <summary>
        ''' Purchase requisition history, loaded on first read and kept for the life of the
        ''' instance.
        ''' </summary>
        Public ReadOnly Property Requisitions() As PurchaseRequisitionHistory
            Get
                If Not FieldManager.FieldExists(_RequisitionsProperty) Then
                    LoadProperty(_RequisitionsProperty, Core.CalvefenGeneralBusinessBase(Of PurchaseRequisitionHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_RequisitionsProperty)
            End Get
        End Property
        Private Shared ReadOnly _RequisitionsProperty As PropertyInfo(Of PurchaseRequisitionHistory) = RegisterProperty(Of PurchaseRequisitionHistory)(Function(c) c.Requisitions)

        Public ReadOnly Property SavedTransactions() As ProductSavedTransactionHistory
            Get
                If Not FieldManager.FieldExists(_SavedTransactionsProperty) Then
                    LoadProperty(_SavedTransactionsProperty, Core.CalvefenGeneralBusinessBase(Of ProductSavedTransactionHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_SavedTransactionsProperty)
            End Get
        End Property
        Private Shared ReadOnly _SavedTransactionsProperty As PropertyInfo(Of ProductSavedTransactionHistory) = RegisterProperty(Of ProductSavedTransactionHistory)(Function(c) c.SavedTransactions)

        Public ReadOnly Property Orders() As SalesOrderHistory
            Get
                If Not FieldManager.FieldExists(_OrdersProperty) Then
                    LoadProperty(_OrdersProperty, Core.CalvefenGeneralBusinessBase(Of SalesOrderHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_OrdersProperty)
            End Get
        End Property
        Private Shared ReadOnly _OrdersProperty As PropertyInfo(Of SalesOrderHistory) = RegisterProperty(Of SalesOrderHistory)(Function(c) c.Orders)

        Public ReadOnly Property SalesPickHistory() As SalesPickHistory
            Get
                If Not FieldManager.FieldExists(_SalesPickHistoryProperty) Then
                    ' Uses Id without the Me qualifier. It reads the same overridden Id property
                    ' as the other getters.
                    LoadProperty(_SalesPickHistoryProperty, Core.CalvefenGeneralBusinessBase(Of SalesPickHistory).GetObject(Id))
                End If
                Return GetProperty(_SalesPickHistoryProperty)
            End Get
        End Property
        Private Shared _SalesPickHistoryProperty As PropertyInfo(Of SalesPickHistory) = RegisterProperty(Of SalesPickHistory)(Function(c) c.SalesPickHistory)

        Public ReadOnly Property Quotes() As SalesQuoteHistory
            Get
                If Not FieldManager.FieldExists(_QuotesProperty) Then
                    LoadProperty(_QuotesProperty, Core.CalvefenGeneralBusinessBase(Of SalesQuoteHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_QuotesProperty)
            End Get
        End Property
        Private Shared ReadOnly _QuotesProperty As PropertyInfo(Of SalesQuoteHistory) = RegisterProperty(Of SalesQuoteHistory)(Function(c) c.Quotes)

        Public ReadOnly Property Deliveries() As SalesDeliveryHistory
            Get
                If Not FieldManager.FieldExists(_DeliveriesProperty) Then
                    LoadProperty(_DeliveriesProperty, Core.CalvefenGeneralBusinessBase(Of SalesDeliveryHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_DeliveriesProperty)
            End Get
        End Property
        Private Shared ReadOnly _DeliveriesProperty As PropertyInfo(Of SalesDeliveryHistory) = RegisterProperty(Of SalesDeliveryHistory)(Function(c) c.Deliveries)

        Public ReadOnly Property Invoices() As SalesInvoiceHistory
            Get
                If Not FieldManager.FieldExists(_InvoicesProperty) Then
                    LoadProperty(_InvoicesProperty, Core.CalvefenGeneralBusinessBase(Of SalesInvoiceHistory).GetObject(Me.Id))
                End If
                Return GetProperty(_InvoicesProperty)
            End Get
        End Property
        Private Shared ReadOnly _InvoicesProperty As PropertyInfo(Of SalesInvoiceHistory) = RegisterProperty(Of SalesInvoiceHistory)(Function(c) c.Invoices)

        ''' <summary>
        ''' Gets the AllocateStock
        ''' </summary>
        Public ReadOnly Property AllocateStock() As AllocateStockHistory
            Get
                If Not FieldManager.FieldExists(_AllocateStockProperty) Then
                    ' Uses the product-specific factory GetObjectByProduct instead of the generic
                    ' base GetObject used by the histories, but is cached the same lazy way.
                    LoadProperty(_AllocateStockProperty, AllocateStockHistory.GetObjectByProduct(Me.Id))
                End If
                Return GetProperty(_AllocateStockProperty)
            End Get
        End Property
        Private Shared ReadOnly _AllocateStockProperty As PropertyInfo(Of AllocateStockHistory) = RegisterProperty(Of AllocateStockHistory)(Function(c) c.AllocateStock)


        ''' <summary>
        ''' Gets the list of product locations Information
        ''' </summary>
        Public ReadOnly Property Locations() As ProductLocationInfoList
            Get
                If Not FieldManager.FieldExists(_LocationsProperty) Then
                    ' Location list for this product, fetched by Id on first read.
                    LoadProperty(_LocationsProperty, ProductLocationInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_LocationsProperty)
            End Get
        End Property
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of ProductLocationInfoList) = RegisterProperty(Of ProductLocationInfoList)(Function(c) c.Locations)

        ''' <summary>
        ''' Gets a list of Product Prices Information
        ''' </summary>
        Public ReadOnly Property ProductPrices() As ProductPricesInfoList
            Get
                If Not FieldManager.FieldExists(_ProductPricesProperty) Then
                    ' Price list fetched through GetProductPriceList with this product's Id on
                    ' first read.
                    LoadProperty(_ProductPricesProperty, ProductPricesInfoList.GetProductPriceList(Me.Id))
                End If
                Return GetProperty(_ProductPricesProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProductPricesProperty As PropertyInfo(Of ProductPricesInfoList) = RegisterProperty(Of ProductPricesInfoList)(Function(c) c.ProductPrices)

        ''' <summary>
        ''' Gets the Financials for this product
        ''' </summary>
        Public ReadOnly Property Financial() As FinancialInfo
            Get
                If Not FieldManager.FieldExists(_FinancialProperty) Then
                    ' The second argument is always False here; only the Id varies between
                    ' products.
                    LoadProperty(_FinancialProperty, FinancialInfo.GetObject(Id, False))
                End If
                Return GetProperty(_FinancialProperty)
            End Get
        End Property
        Private Shared ReadOnly _FinancialProperty As PropertyInfo(Of FinancialInfo) = RegisterProperty(Of FinancialInfo)(Function(c) c.Financial)

        ''' <summary>
        ''' Gets the Charts Information
        ''' </summary>
        Public ReadOnly Property Charts() As ChartInfo
            Get
                If Not FieldManager.FieldExists(_ChartsProperty) Then
                    ' Chart data fetched by Id on first read and then kept.
                    LoadProperty(_ChartsProperty, ChartInfo.GetObject(Id))
                End If
                Return GetProperty(_ChartsProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChartsProperty As PropertyInfo(Of ChartInfo) = RegisterProperty(Of ChartInfo)(Function(c) c.Charts)

        ''' <summary>
        ''' Gets the Product Suppliers Information
        ''' </summary>
        Public ReadOnly Property Suppliers() As SupplierInfoList
            Get
                If Not FieldManager.FieldExists(_SuppliersProperty) Then
                    ' Supplier list fetched by Id on first read and then kept.
                    LoadProperty(_SuppliersProperty, SupplierInfoList.GetList(Id))
                End If
                Return GetProperty(_SuppliersProperty)
            End Get
        End Property
        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of SupplierInfoList) = RegisterProperty(Of SupplierInfoList)(Function(c) c.Suppliers)

        ''' <summary>
        ''' Gets Created By
        ''' </summary>
        Public ReadOnly Property CreatedOn() As String
            Get
                ' Holds text that DataPortal_Fetch has already joined: the creator's name, a dash,
                ' then the creation date in the current culture's short date pattern. No DateTime
                ' is kept, so this value cannot be sorted or compared as a date.
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedOn)

        ''' <summary>
        ''' Gets Modified By
        ''' </summary>
        Public ReadOnly Property LastModifiedOn() As String
            Get
                ' Built the same way as CreatedOn, from the last-modified-by and last-modified-on
                ' columns.
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedOn)

        ''' <summary>
        ''' Gets the Product Photo
        ''' </summary>
        Public ReadOnly Property Image() As Byte()
            Get
                ' Nothing when the summary row has no photo, because the fetch uses TryCast and
                ' any value that is not a Byte array becomes Nothing. Callers must check for
                ' Nothing before decoding an image.
                Return GetProperty(_ImageProperty)
            End Get
        End Property
        Private Shared ReadOnly _ImageProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Image)

        ''' <summary>
        ''' Extended properties for the product.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyInfoList
            Get
                If Not FieldManager.FieldExists(_ExtendedPropertiesProperty) Then
                    ' Extended property list fetched by Id on first read.
                    LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyInfoList.GetList(Id))
                End If
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property
        Private Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyInfoList) = RegisterProperty(Of ExtendedPropertyInfoList)(Function(c) c.ExtendedProperties)

        ''' <summary>
        ''' Gets the Reminders Information
        ''' </summary>
        Public ReadOnly Property Reminders() As Common.Enquiry.ReminderInfoList
            Get
                If Not FieldManager.FieldExists(_RemindersProperty) Then
                    ' Passes the Product reminder type along with the Id to the list factory, so
                    ' the request names both the record and its kind.
                    LoadProperty(_RemindersProperty, Common.Enquiry.ReminderInfoList.GetList(Id, Enumerations.ReminderType.Product))
                End If
                Return GetProperty(_RemindersProperty)
            End Get
        End Property
        Private Shared ReadOnly _RemindersProperty As PropertyInfo(Of Common.Enquiry.ReminderInfoList) = RegisterProperty(Of Common.Enquiry.ReminderInfoList)(Function(c) c.Reminders)

        ''' <summary>
        ''' Gets the List of Units of Measure
        ''' </summary>
        Public ReadOnly Property UnitOfMeasure() As UnitOfMeasureInfoList
            Get
                ' Has no loading guard. It is filled from the second result set during
                ' DataPortal_Fetch and depends on that fetch having run.
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property
        Private Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of UnitOfMeasureInfoList) = RegisterProperty(Of UnitOfMeasureInfoList)(Function(c) c.UnitOfMeasure)

        ''' <summary>
        ''' Gets the Product Alternatives
        ''' </summary>
        Public ReadOnly Property Alternatives() As AlternativeProductInfoList
            Get
                ' No loading guard. Filled from the third result set during the fetch.
                Return GetProperty(_AlternativesProperty)
            End Get
        End Property
        Private Shared ReadOnly _AlternativesProperty As PropertyInfo(Of AlternativeProductInfoList) = RegisterProperty(Of AlternativeProductInfoList)(Function(c) c.Alternatives)

        ''' <summary>
        ''' Gets the Associated Products
        ''' </summary>
        Public ReadOnly Property Associations() As AssociatedProductInfoList
            Get
                ' No loading guard. Filled from the fourth result set during the fetch; the
                ' backing field is named _AssociatedProperty rather than after the property.
                Return GetProperty(_AssociatedProperty)
            End Get
        End Property
        Private Shared ReadOnly _AssociatedProperty As PropertyInfo(Of AssociatedProductInfoList) = RegisterProperty(Of AssociatedProductInfoList)(Function(c) c.Associations)

        ''' <summary>
        ''' Gets the customer Product Information
        ''' </summary>
        Public ReadOnly Property Customers() As CustomerProductInfoList
            Get
                ' No loading guard. Filled from the fifth and last result set during the fetch.
                Return GetProperty(_CustomersProperty)
            End Get
        End Property
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of CustomerProductInfoList) = RegisterProperty(Of CustomerProductInfoList)(Function(c) c.Customers)

        ''' <summary>
        ''' Gets the product tracking information
        ''' </summary>
        Public ReadOnly Property Tracking() As TrackingView
            Get
                ' Tracking view fetched by Id on first read and then kept.
                If Not FieldManager.FieldExists(_TrackingProperty) Then
                    LoadProperty(_TrackingProperty, TrackingView.GetObject(Id))
                End If
                Return GetProperty(_TrackingProperty)
            End Get
        End Property
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TrackingView) = RegisterProperty(Of TrackingView)(Function(c) c.Tracking)

        ''' <summary>
        ''' Gets clear ChangeLogInfoList
        ''' </summary>
        Public ReadOnly Property ClearChangeLogHistory() As String
            Get
                ' Shares the change log field with ChangeLog and ChangeLogHistory. Whichever of
                ' the three is read first loads the list, and the others reuse it. This one
                ' returns that list's ClearChangeLogHistory text.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ChangeLogInfoList).GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty).ClearChangeLogHistory
            End Get
        End Property
        ''' <summary>
        ''' Gets ChangeLogInfoList
        ''' </summary>
        Public ReadOnly Property ChangeLog() As String
            Get
                ' Returns the shared change log as text from GetLog, with descending order
                ' requested.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ChangeLogInfoList).GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty).GetLog(ChangeLogInfoList(Of ChangeLogInfoList).ChangeLogOrder.Descending)
            End Get
        End Property

        Public ReadOnly Property ChangeLogHistory() As ChangeLogInfoList
            Get
                ' Returns the shared change log list itself, loading it first if neither of the
                ' other two change log properties has.
                If Not FieldManager.FieldExists(_ChangeLogProperty) Then
                    LoadProperty(_ChangeLogProperty, ChangeLogInfoList(Of ChangeLogInfoList).GetList(Id))
                End If
                Return GetProperty(_ChangeLogProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registered under the ChangeLogHistory name. ChangeLog and ClearChangeLogHistory have no
        ''' field of their own and read through this one.
        ''' </summary>
        Private Shared ReadOnly _ChangeLogProperty As PropertyInfo(Of ChangeLogInfoList) = RegisterProperty(Of ChangeLogInfoList)(Function(c) c.ChangeLogHistory)

        ''' <summary>
        ''' Gets the Product's assemble stock information.
        ''' </summary>
        Public ReadOnly Property AssemblyInfo() As AssemblyInfo
            Get
                If Not FieldManager.FieldExists(_AssemblyInfoProperty) Then
                    ' Written with its full namespace so it names the AssemblyInfo type rather
                    ' than this property of the same name.
                    LoadProperty(_AssemblyInfoProperty, Inventory.Enquiry.AssemblyInfo.GetObject(Id))
                End If
                Return GetProperty(_AssemblyInfoProperty)
            End Get
        End Property
        Private Shared ReadOnly _AssemblyInfoProperty As PropertyInfo(Of AssemblyInfo) = RegisterProperty(Of AssemblyInfo)(Function(c) c.AssemblyInfo)

        ''' <summary>
        ''' Gets DocumentStore List
        ''' </summary>
        Public ReadOnly Property DocumentStore() As DocumentStoreInfoList
            Get
                If Not FieldManager.FieldExists(_DocumentStoreProperty) Then
                    ' Keyed by the Id together with the type Inventory.Product, not this enquiry
                    ' class. The list is asked for documents stored against that type and Id.
                    LoadProperty(_DocumentStoreProperty, DocumentStoreInfoList(Of DocumentStoreInfoList).GetList(Id, GetType(Inventory.Product)))
                End If
                Return GetProperty(_DocumentStoreProperty)
            End Get
        End Property
        Private Shared ReadOnly _DocumentStoreProperty As PropertyInfo(Of DocumentStoreInfoList) = RegisterProperty(Of DocumentStoreInfoList)(Function(c) c.DocumentStore)

        ''' <summary>
        ''' Gets PictureInfoList
        ''' </summary>
        Public ReadOnly Property Pictures() As PictureInfoList
            Get
                If Not FieldManager.FieldExists(_PicturesProperty) Then
                    ' Uses the same Id and Inventory.Product type key as DocumentStore to fetch
                    ' the picture list.
                    LoadProperty(_PicturesProperty, PictureInfoList(Of PictureInfoList).GetList(Id, GetType(Inventory.Product)))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureInfoList) = RegisterProperty(Of PictureInfoList)(Function(c) c.Pictures)

        ''' <summary>
        ''' Gets the secondary barcode information
        ''' </summary>
        Public ReadOnly Property Barcodes() As ProductBarcodeInfoList
            Get
                ' Has no loading guard. DataPortal_Fetch fills it with a separate list fetch for
                ' the row's ProductId.
                Return GetProperty(_BarcodesProperty)
            End Get
        End Property
        Private Shared ReadOnly _BarcodesProperty As PropertyInfo(Of ProductBarcodeInfoList) = RegisterProperty(Of ProductBarcodeInfoList)(Function(c) c.Barcodes)

        ''' <summary>
        ''' Gets the list of activities of this product.
        ''' </summary>
        Public ReadOnly Property ActivityHistory() As ActivityHistoryProduct
            Get
                If Not FieldManager.FieldExists(_ActivityHistoryProperty) Then
                    ' Activity history, fetched through the shared generic base GetObject on first
                    ' read.
                    LoadProperty(_ActivityHistoryProperty, Core.CalvefenGeneralBusinessBase(Of ActivityHistoryProduct).GetObject(Id))
                End If
                Return GetProperty(_ActivityHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActivityHistoryProperty As PropertyInfo(Of ActivityHistoryProduct) = RegisterProperty(Of ActivityHistoryProduct)(Function(c) c.ActivityHistory)

        ''' <summary>
        ''' Gets the CaseFileHistories
        ''' </summary>
        Public ReadOnly Property CaseFileHistory() As CaseFileHistoryProduct
            Get
                If Not FieldManager.FieldExists(_CaseFileHistoryProperty) Then
                    ' Case file history, loaded and cached with the same lazy pattern.
                    LoadProperty(_CaseFileHistoryProperty, Core.CalvefenGeneralBusinessBase(Of CaseFileHistoryProduct).GetObject(Id))
                End If
                Return GetProperty(_CaseFileHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _CaseFileHistoryProperty As PropertyInfo(Of CaseFileHistoryProduct) = RegisterProperty(Of CaseFileHistoryProduct)(Function(c) c.CaseFileHistory)

        ''' <summary>
        ''' Gets the ServiceHistories
        ''' </summary>
        Public ReadOnly Property ServiceHistory() As ServiceHistoryProduct
            Get
                If Not FieldManager.FieldExists(_ServiceHistoryProperty) Then
                    ' Service history, loaded and cached with the same lazy pattern.
                    LoadProperty(_ServiceHistoryProperty, Core.CalvefenGeneralBusinessBase(Of ServiceHistoryProduct).GetObject(Id))
                End If
                Return GetProperty(_ServiceHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceHistoryProperty As PropertyInfo(Of ServiceHistoryProduct) = RegisterProperty(Of ServiceHistoryProduct)(Function(c) c.ServiceHistory)

        ''' <summary>
        ''' Gets the Stocktakes
        ''' </summary>
        Public ReadOnly Property Stocktakes() As StocktakeHistory
            Get
                If Not FieldManager.FieldExists(_StocktakeHistoryProperty) Then
                    ' Stocktake history, loaded on first read and kept for the life of the
                    ' instance.
                    LoadProperty(_StocktakeHistoryProperty, Core.CalvefenGeneralBusinessBase(Of StocktakeHistory).GetObject(Id))
                End If
                Return GetProperty(_StocktakeHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _StocktakeHistoryProperty As PropertyInfo(Of StocktakeHistory) = RegisterProperty(Of StocktakeHistory)(Function(c) c.Stocktakes)

        ''' <summary>
        ''' Gets the ProductStockTransfers
        ''' </summary>
        Public ReadOnly Property StockTransfers() As ProductStockTransferHistory
            Get
                If Not FieldManager.FieldExists(_StockTransferHistoryProperty) Then
                    ' Stock transfer history, loaded on first read and kept for the life of the
                    ' instance.
                    LoadProperty(_StockTransferHistoryProperty, Core.CalvefenGeneralBusinessBase(Of ProductStockTransferHistory).GetObject(Id))
                End If
                Return GetProperty(_StockTransferHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _StockTransferHistoryProperty As PropertyInfo(Of ProductStockTransferHistory) = RegisterProperty(Of ProductStockTransferHistory)(Function(c) c.StockTransfers)

        ''' <summary>
        ''' Gets the ProductServiceActions
        ''' </summary>
        Public ReadOnly Property ServiceActions() As ProductServiceActionHistory
            Get
                If Not FieldManager.FieldExists(_ServiceActionHistoryProperty) Then
                    ' Service action history, loaded on first read through the generic base
                    ' factory.
                    LoadProperty(_ServiceActionHistoryProperty, Core.CalvefenGeneralBusinessBase(Of ProductServiceActionHistory).GetObject(Id))
                End If
                Return GetProperty(_ServiceActionHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceActionHistoryProperty As PropertyInfo(Of ProductServiceActionHistory) = RegisterProperty(Of ProductServiceActionHistory)(Function(c) c.ServiceActions)

        ''' <summary>
        ''' Gets the ManufactureIssues
        ''' </summary>
        Public ReadOnly Property ManufactureIssueHistory() As ProductManufactureIssueHistory
            Get
                If Not FieldManager.FieldExists(_ManufactureIssueHistoryProperty) Then
                    ' Manufacture issue history, loaded on first read through the generic base
                    ' factory.
                    LoadProperty(_ManufactureIssueHistoryProperty, Core.CalvefenGeneralBusinessBase(Of ProductManufactureIssueHistory).GetObject(Id))
                End If
                Return GetProperty(_ManufactureIssueHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _ManufactureIssueHistoryProperty As PropertyInfo(Of ProductManufactureIssueHistory) = RegisterProperty(Of ProductManufactureIssueHistory)(Function(c) c.ManufactureIssueHistory)

        ''' <summary>
        ''' Gets the ManufactureOrders
        ''' </summary>
        Public ReadOnly Property ManufactureOrderHistory() As ProductManufactureOrderHistory
            Get
                If Not FieldManager.FieldExists(_ManufactureOrderHistoryProperty) Then
                    ' Manufacture order history, loaded on first read through the generic base
                    ' factory.
                    LoadProperty(_ManufactureOrderHistoryProperty, Core.CalvefenGeneralBusinessBase(Of ProductManufactureOrderHistory).GetObject(Id))
                End If
                Return GetProperty(_ManufactureOrderHistoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _ManufactureOrderHistoryProperty As PropertyInfo(Of ProductManufactureOrderHistory) = RegisterProperty(Of ProductManufactureOrderHistory)(Function(c) c.ManufactureOrderHistory)


#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Completion handler in the shape of a CSLA asynchronous data portal call. It stores the
        ''' returned object as the Documents list and raises PropertyChanged with that field's name
        ''' so bound views read Documents again. It replaces any list that the Documents getter
        ''' loaded earlier.
        ''' </summary>
        Private Sub CallbackMethod(Of T)(sender As Object, e As Csla.DataPortalResult(Of T))
            LoadProperty(_DocumentsProperty, e.Object)
            OnPropertyChanged(_DocumentsProperty.Name)
        End Sub


        ''' <summary>
        ''' Private, so instances come only from the data portal. The portal creates the object
        ''' through this constructor before it calls DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
            ' Runs on every construction, so each GetObject call runs
            ' TaxEngine.RefreshTaxList(True) before any product data is read.
            Core.Transaction.TaxEngine.RefreshTaxList(True)
        End Sub

        ''' <summary>
        ''' Wraps the Id in SingleCriteria so the data portal can route the request to the
        ''' DataPortal_Fetch overload that takes that criteria type. When no row matches, the
        ''' DoesNotExistException thrown by the fetch ends the call.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As Product
            Return DataPortal.Fetch(Of Product)(New SingleCriteria(Of Product, Integer)(Id))
        End Function

        ''' <summary>
        ''' Reads the product with one stored procedure call that returns five result sets in a
        ''' fixed order: the summary row, units of measure, alternatives, associated products and
        ''' customer products. The NextResult calls below must follow the procedure's order, or a
        ''' list would be built from another list's columns.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of Product, Integer))
            ' CSLA's ConnectionManager counts references to its connection. Leaving this Using
            ' block releases this use, rather than closing a connection that an enclosing data
            ' portal call may share.
            Using sqlConnection As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using sqlCommand As SqlCommand = sqlConnection.Connection.CreateCommand

                    ' The command runs as a stored procedure, so the text below is only the
                    ' procedure name and the key goes in as a parameter.
                    sqlCommand.CommandType = CommandType.StoredProcedure
                    sqlCommand.CommandText = "[ic].[getProductSummary]"

                    ' criteria.Value is the Id that was passed to GetObject.
                    sqlCommand.Parameters.AddWithValue("@ProductId", criteria.Value)

                    ' The reader is wrapped in ExtendedSafeDataReader, whose typed getters
                    ' (GetEnum, IsDBNull by column name) are used throughout. The reader and the
                    ' command are disposed at the end of their Using blocks.
                    Using dr As New ExtendedSafeDataReader(sqlCommand.ExecuteReader)
                        With dr

                            ' An empty first result set means no product has that Id. Throwing
                            ' here stops the fetch before any field is loaded, so no half-filled
                            ' Product reaches the caller.
                            If .Read = False Then
                                Throw New DoesNotExistException(GetType(Product))
                            End If

                            ' Id is taken from the returned row, not from criteria. It becomes the
                            ' key for the lazy getters.
                            LoadProperty(_IdProperty, .GetInteger("ProductId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_CostingMethodProperty, .GetString("CostingMethod"))
                            ' ToFriendlyName is applied only to the posting, back-to-back and
                            ' replenishment columns; the costing method is kept as read.
                            LoadProperty(_PostingMethodProperty, .GetString("InventoryPostByMethod").ToFriendlyName)
                            LoadProperty(_IsDiminishedStockProperty, .GetBoolean("IsDiminishingStock"))
                            LoadProperty(_IsSerialTrackedProperty, .GetBoolean("IsSerialTracked"))
                            LoadProperty(_AllowDuplicateSerialNumbersProperty, .GetBoolean("AllowDuplicateSerialNo"))
                            LoadProperty(_AllowTrackingOnStockInProperty, .GetBoolean("AllowTrackingOnStockIn"))
                            LoadProperty(_AllowTrackingOnStockOutProperty, .GetBoolean("AllowTrackingOnStockOut"))
                            LoadProperty(_IsLotTrackedProperty, .GetBoolean("IsLotTracked"))
                            LoadProperty(_LotUseByDateRequiredProperty, .GetBoolean("IsLotUseByDateReqd"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_SalesNotesProperty, .GetString("SalesNotes"))
                            LoadProperty(_AllowNegativeStockProperty, .GetBoolean("AllowNegativeStock"))
                            LoadProperty(_WebsiteProperty, .GetString("Website"))
                            ' The sort code, group and default unit fields are stored as
                            ' description then code in brackets: description Fasteners and code
                            ' FST give "Fasteners (FST)". If both columns read as empty strings,
                            ' the stored text is " ()".
                            LoadProperty(_SortCodeDescriptionProperty, String.Format("{0} ({1})", .GetString("SortCodeDescription"), .GetString("SortCodeCode")))
                            LoadProperty(_GroupDescriptionProperty, String.Format("{0} ({1})", .GetString("GroupDescription"), .GetString("GroupCode")))
                            LoadProperty(_DefaultUOMDescriptionProperty, String.Format("{0} ({1})", .GetString("BaseUnitOfMeasureDescription"), .GetString("BaseUnitOfMeasureCode")))
                            ' Mass and Volume are each built from an enum unit column and a
                            ' decimal value column, then turned into text with ToString at once,
                            ' so only that text is stored.
                            LoadProperty(_MassProperty, New Mass With {.Measure = dr.GetEnum(Of Enumerations.MassUnit)("MassUnitId"), .Value = dr.GetDecimal("MassValue")}.ToString)
                            LoadProperty(_VolumeProperty, New Volume With {.Measure = dr.GetEnum(Of Enumerations.VolumeUnit)("VolumeUnitId"), .Value = dr.GetDecimal("VolumeValue")}.ToString)
                            ' TryCast turns a missing photo, whether it arrives as DBNull or
                            ' Nothing, into Nothing instead of throwing, so Image is Nothing for
                            ' products without a photo.
                            LoadProperty(_ImageProperty, TryCast(.GetValue("Photo"), Byte()))
                            LoadProperty(_BackToBackOrderingMethodProperty, .GetString("BackToBackOrderingMethod").ToFriendlyName)
                            ' Barcodes come from a separate list fetch keyed by the row's
                            ' ProductId, not from another result set of this procedure.
                            LoadProperty(_BarcodesProperty, Inventory.Enquiry.ProductBarcodeInfoList.GetList(.GetInteger("ProductId")))
                            ' Enum counterpart of the back-to-back text loaded two lines above,
                            ' read from the numeric Id column.
                            LoadProperty(_BackToBackOrderingMethodIDProperty, .GetEnum(Of Calvefen.Vision.Platform.Core.Enumerations.BackToBackOrderingMethod)("BackToBackOrderingMethodId"))
                            LoadProperty(_AllowUnitCostEditProperty, .GetBoolean("AllowUnitCostEdit"))
                            LoadProperty(_AllowSalesPickProperty, .GetBoolean("AllowSalesPick"))
                            LoadProperty(_IsGiftCardProperty, .GetBoolean("IsGiftCard"))
                            LoadProperty(_AllowPurchasesProperty, .GetBoolean("AllowPurchases"))
                            LoadProperty(_AllowSalesProperty, .GetBoolean("AllowSales"))
                            LoadProperty(_AllowJobsProperty, .GetBoolean("AllowJobs"))
                            LoadProperty(_AllowServiceProperty, .GetBoolean("AllowService"))
                            LoadProperty(_AllowInventoryProperty, .GetBoolean("AllowInventory"))
                            LoadProperty(_StockReplenishmentOptionProperty, .GetString("StockReplenishmentOption").ToFriendlyName)
                            LoadProperty(_StopSaleOrdersProperty, .GetBoolean("StopSaleOrders"))
                            LoadProperty(_StopPurchaseOrdersProperty, .GetBoolean("StopPurchaseOrders"))
                            LoadProperty(_PrintLabelsProperty, .GetBoolean("PrintLabels"))

                            ' Both replacement fields load only when the replacement description
                            ' is present. Otherwise they keep their registered defaults, so
                            ' ReplacementProductPrompt is False for products without a
                            ' replacement.
                            If Not .IsDBNull("ReplacementProductDescription") Then
                                LoadProperty(_ReplacementProductDescriptionProperty, String.Format("{0} ({1})", .GetString("ReplacementProductCode"), .GetString("ReplacementProductDescription")))
                                LoadProperty(_ReplacementProductPromptProperty, .GetBoolean("ReplacementProductPrompt"))
                            End If

                            ' Everything about the source-from product, including the ratio, is
                            ' loaded only when its description column is not null.
                            If Not .IsDBNull("SourceFromProductDescription") Then

                                LoadProperty(_SourceFromProductDescriptionProperty, String.Format("{0} ({1})", .GetString("SourceFromProductCode"), .GetString("SourceFromProductDescription")))
                                LoadProperty(_SourceFromProductMethodChoiceProperty, .GetString("SourceFromProductChoice"))
                                LoadProperty(_SourceFromProductRatioMethodProperty, .GetString("SourceFromProductRatioMethod"))
                                ' A stored ratio wins. Only when the ratio column is null is the
                                ' ratio derived from the base quantity of the source product's
                                ' unit and of this product's base unit.
                                If .IsDBNull("SourceFromProductRatio") Then

                                    ' Both unit details are looked up by unit Id in
                                    ' DetailInfoCache, not read from this row. The ratio is the
                                    ' source unit's BaseQuantity divided by this product's
                                    ' BaseQuantity.
                                    Dim sValue As UnitOfMeasureDetailInfo = DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(.GetInteger("BaseSourceFromUnitOfMeasureId"))
                                    Dim pValue As UnitOfMeasureDetailInfo = DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(.GetInteger("BaseUnitOfMeasureId"))
                                    ' Divides with SafeDivide and formats with thousands
                                    ' separators and up to eight decimals. Base quantities 24 and
                                    ' 2 give "12 to 1 ratio"; 1 and 3 give "0.33333333 to 1
                                    ' ratio".
                                    LoadProperty(_SourceFromProductRatioProperty, String.Format("{0:#,##0.########} to 1 ratio", sValue.BaseQuantity.SafeDivide(pValue.BaseQuantity)))
                                Else

                                    ' Uses the stored ratio with the same format: a value of
                                    ' 1500.25 gives "1,500.25 to 1 ratio".
                                    LoadProperty(_SourceFromProductRatioProperty, String.Format("{0:#,##0.########} to 1 ratio", .GetDecimal("SourceFromProductRatio")))
                                End If

                            End If


                            ' The user name and date are joined here into one display string, with
                            ' the date in the short date pattern. The modified pair on the next
                            ' line is joined the same way.
                            LoadProperty(_CreatedOnProperty, String.Format("{0} - {1:d}", .GetString("CreatedBy"), .GetDateTime("CreatedOn")))
                            LoadProperty(_LastModifiedOnProperty, String.Format("{0} - {1:d}", .GetString("LastModifiedBy"), .GetDateTime("LastModifiedOn")))

                            ' Each NextResult moves to the next result set, and the list factory
                            ' reads its rows from the reader where it now stands. These calls and
                            ' factories must stay in this order.
                            .NextResult()
                            ' Second result set: unit of measure rows.
                            LoadProperty(_UnitOfMeasureProperty, Inventory.Enquiry.UnitOfMeasureInfoList.GetList(dr))
                            .NextResult()
                            ' Third result set: alternative product rows.
                            LoadProperty(_AlternativesProperty, AlternativeProductInfoList.GetList(dr))
                            .NextResult()
                            ' Fourth result set: associated product rows.
                            LoadProperty(_AssociatedProperty, AssociatedProductInfoList.GetList(dr))
                            .NextResult()
                            ' Fifth result set: customer product rows, the last one read.
                            LoadProperty(_CustomersProperty, CustomerProductInfoList.GetList(dr))

                        End With
                    End Using

                End Using

            End Using

        End Sub

#End Region


        ''' <summary>
        ''' Get custom view data.
        ''' </summary>
        Public Function GetCustomViewData(info As Admin.ExternalDataViewerInfo) As DataSet Implements Calvefen.Vision.Platform.Enquiry.ICustomViewData.GetCustomViewData

            ' Caches one DataSet per view name for the life of this instance. The first request
            ' builds it through CustomView.GetCustomViewData with this product's Id, and later
            ' requests with the same name get that same DataSet even if the data has since
            ' changed. Two viewers that share a Name but differ in other settings share one entry.
            If Not _customViewData.ContainsKey(info.Name) Then
                _customViewData.Add(info.Name, Calvefen.Vision.Platform.Enquiry.CustomView.GetCustomViewData(info, Me.Id))
            End If
            ' Returns the cached DataSet itself, so changes a caller makes to it are seen by later
            ' callers asking for the same view name.
            Return _customViewData(info.Name)

        End Function

        ''' <summary>
        ''' Declared with Dim, which makes it Private at class level. It is not a registered CSLA
        ''' property, so the field manager does not track it, and each new instance starts with an
        ''' empty cache.
        ''' </summary>
        Dim _customViewData As New System.Collections.Generic.Dictionary(Of String, DataSet)


    End Class

End Namespace
