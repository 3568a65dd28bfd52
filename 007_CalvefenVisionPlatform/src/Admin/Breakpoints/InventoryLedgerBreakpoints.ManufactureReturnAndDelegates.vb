Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace Admin.Breakpoints

  ' Events relating to Manufacture Return

  Partial Public Class InventoryLedgerBreakpoints
    Inherits BreakpointModuleBase

    ''' <summary>
    ''' This breakpoint intercepts an incoming request for material lines data. During this event process it is
    ''' possible to intercept the data source object that would otherwise be passed to the data repository
    ''' so that it may be disabled and replaced with a pre-loaded dataset. The new data set should then be returned
    ''' via the AlternateResults property of the event arguments object.  (The new data set must be provided so
    ''' as to have an identical format to the current application data source subject to the administration point.)
    ''' </summary>
    ''' <param name="transaction">The Manufacture Return containing the lines to be loaded.</param>
    ''' <param name="e">The cell repository event arguments.</param>
    Public Sub OnManufactureReturnMaterialsDisableCustomCellRepository(transaction As Transaction.ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of Transaction.ManufactureMaterialLine))
      ' A RaiseEvent with no subscribers does nothing, so an add-on that never subscribes leaves
      ' the request unchanged. Handlers run one after another on the caller's thread and all
      ' receive the same e instance.
      RaiseEvent ManufactureReturnMaterialsDisableCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' This breakpoint intercepts an incoming request for material lines data. During this event process it is
    ''' possible to intercept the data source object that would otherwise be passed to the data repository
    ''' so that it may be disabled and replaced with a pre-loaded dataset. The new data set should then be returned
    ''' via the AlternateResults property of the event arguments object.  (The new data sets must be provided so
    ''' as to have an identical format to the current application data source subject to the administration point.)
    ''' </summary>
    ''' <param name="transaction">The Manufacture Return containing the lines to be loaded.</param>
    ''' <param name="e">The Custom Repository event arguments (of ManufactureMaterialLine).</param>

    <BreakpointEventCategory("ManufactureReturn")>
    Public Event ManufactureReturnMaterialsUseCustomCellRepository As ManufactureReturnMaterialsUseCustomCellRepositoryEventHandler
    Public Delegate Sub ManufactureReturnMaterialsUseCustomCellRepositoryEventHandler(transaction As Transaction.ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of Transaction.ManufactureMaterialLine))

    Public Sub OnManufactureReturnMaterialsUseCustomCellRepository(transaction As Transaction.ManufactureReturn, e As BreakpointCellRepositoryEventArgs(Of Transaction.ManufactureMaterialLine))
      ' This shares its argument type with the Disable breakpoint above. Whatever a handler sets
      ' on e is visible to later handlers and to the caller once this returns.
      RaiseEvent ManufactureReturnMaterialsUseCustomCellRepository(transaction, e)
    End Sub

    ''' <summary>
    ''' This breakpoint allows code to run when a custom repository button of a material line is clicked.
    ''' </summary>

    <BreakpointEventCategory("ManufactureReturn")>
    Public Event ManufactureReturnMaterialsUseCustomRepositoryButtonClick As ManufactureReturnMaterialsUseCustomRepositoryButtonClickEventHandler
    Public Delegate Sub ManufactureReturnMaterialsUseCustomRepositoryButtonClickEventHandler(transaction As Transaction.ManufactureReturn, e As BreakpointCellRepositoryClickEventArgs(Of Transaction.ManufactureMaterialLine))

    ''' <summary>
    ''' Handlers run to completion before this returns. A slow or throwing handler therefore holds
    ''' up or aborts the caller's click handling.
    ''' </summary>
    Public Sub OnManufactureReturnMaterialsUseCustomRepositoryButtonClick(transaction As Transaction.ManufactureReturn, e As BreakpointCellRepositoryClickEventArgs(Of Transaction.ManufactureMaterialLine))
      RaiseEvent ManufactureReturnMaterialsUseCustomRepositoryButtonClick(transaction, e)
    End Sub

    ''' <summary>
    ''' This breakpoint allows code to run after a Manufacture Return has been opened.
    ''' </summary>
    ''' <param name="transaction">The Manufacture Return transaction object.</param>
    ''' <param name="e">The open event arguments.</param>

    <BreakpointEventCategory("ManufactureReturn")>
    Public Event AfterManufactureReturnOpen As AfterManufactureReturnOpenEventHandler
    Public Delegate Sub AfterManufactureReturnOpenEventHandler(transaction As Transaction.ManufactureReturn, e As BreakpointOpenEventArgs)

    ''' <summary>
    ''' This takes BreakpointOpenEventArgs, not BreakpointCancelEventArgs, which the Before*Save
    ''' shapes below use. It is raised once the return is already open.
    ''' </summary>
    Public Sub OnAfterManufactureReturnOpen(transaction As Transaction.ManufactureReturn, e As BreakpointOpenEventArgs)
      RaiseEvent AfterManufactureReturnOpen(transaction, e)
    End Sub

    ''' <summary>
    ''' This breakpoint allows the addition of new (valid) code in an event process that will run after the
    ''' current platform module, a "New" Manufacture Return.
    ''' </summary>
    ''' <param name="transaction">The Manufacture Return transaction object.</param>
    ''' <param name="e">Event Arguments relevant to the event process.</param>

    <BreakpointEventCategory("ManufactureReturn")>
    Public Event AfterManufactureReturnAdd As AfterManufactureReturnAddEventHandler
    Public Delegate Sub AfterManufactureReturnAddEventHandler(transaction As Transaction.ManufactureReturn, e As BreakpointAddEventArgs)

    ''' <summary>
    ''' The argument type is BreakpointAddEventArgs rather than a cancel type. The Manufacture
    ''' Return passed in is the newly added one.
    ''' </summary>
    Public Sub OnAfterManufactureReturnAdd(transaction As Transaction.ManufactureReturn, e As BreakpointAddEventArgs)
      RaiseEvent AfterManufactureReturnAdd(transaction, e)
    End Sub

    ' End of category

    Public Delegate Sub AfterAssemblyLoadedEventHandler(assembly As Inventory.Assembly, e As BreakpointEventArgs)
    ''' <summary>
    ''' These delegates are the signatures add-on handlers are compiled against. Changing a
    ''' parameter type or count breaks every existing subscriber to the matching event.
    ''' </summary>
    Public Delegate Sub AfterAssemblyNewEventHandler(assembly As Inventory.Assembly, e As BreakpointEventArgs)
    Public Delegate Sub AfterAssemblySaveEventHandler(assembly As Inventory.Assembly, e As BreakpointEventArgs)
    Public Delegate Sub AfterProductLoadedEventHandler(product As Inventory.Product, e As BreakpointEventArgs)
    Public Delegate Sub AfterProductNewEventHandler(product As Inventory.Product, e As BreakpointEventArgs)
    Public Delegate Sub AfterProductSaveEventHandler(product As Inventory.Product, e As BreakpointEventArgs)
    Public Delegate Sub AfterQuickProductLoadedEventHandler(product As Inventory.Product, e As BreakpointEventArgs)
    Public Delegate Sub AfterQuickProductNewEventHandler(product As Inventory.Product, e As BreakpointEventArgs)
    Public Delegate Sub AfterQuickProductSaveEventHandler(product As Inventory.Product, e As BreakpointEventArgs)
    ''' <summary>
    ''' The stock allocation shapes pass Inventory.Transaction.AllocateStock under the parameter
    ''' name transaction, matching the Manufacture Return breakpoints above.
    ''' </summary>
    Public Delegate Sub AfterStockAllocationLoadedEventHandler(transaction As Inventory.Transaction.AllocateStock, e As BreakpointEventArgs)
    Public Delegate Sub AfterStockAllocationSaveEventHandler(transaction As Inventory.Transaction.AllocateStock, e As BreakpointEventArgs)
    Public Delegate Sub AfterStructuredProductLoadedEventHandler(StructuredProduct As Inventory.StructuredProduct, e As BreakpointEventArgs)
    Public Delegate Sub AfterStructuredProductNewEventHandler(StructuredProduct As Inventory.StructuredProduct, e As BreakpointEventArgs)
    Public Delegate Sub AfterStructuredProductSaveEventHandler(StructuredProduct As Inventory.StructuredProduct, e As BreakpointEventArgs)
    Public Delegate Sub AssemblyCustomRibbonButtonClickEventHandler(assembly As Inventory.Assembly, e As BreakpointCustomRibbonButtonClickEventArgs)
    ''' <summary>
    ''' Every *CustomRibbonButtonRegister shape receives only sender As Object and no business
    ''' object. A register handler cannot rely on a loaded assembly, product or transaction.
    ''' </summary>
    Public Delegate Sub AssemblyCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    ''' <summary>
    ''' The Before*Save shapes take BreakpointCancelEventArgs, while their After* counterparts take
    ''' plain BreakpointEventArgs. Keep that pairing when adding a new Before/After set.
    ''' </summary>
    Public Delegate Sub BeforeAssemblySaveEventHandler(assembly As Inventory.Assembly, e As BreakpointCancelEventArgs)
    Public Delegate Sub BeforeProductSaveEventHandler(product As Inventory.Product, e As BreakpointCancelEventArgs)
    ''' <summary>
    ''' The product search shapes have no sender or object parameter. Everything a handler reads or
    ''' changes travels in e.
    ''' </summary>
    Public Delegate Sub BeforeProductSearchEventHandler(e As BeforeProductSearchEventArgs)
    Public Delegate Sub BeforeQuickProductSaveEventHandler(product As Inventory.Product, e As BreakpointCancelEventArgs)
    Public Delegate Sub BeforeStockAllocationSaveEventHandler(transaction As Inventory.Transaction.AllocateStock, e As BreakpointCancelEventArgs)
    Public Delegate Sub BeforeStructuredProductSaveEventHandler(StructuredProduct As Inventory.StructuredProduct, e As BreakpointCancelEventArgs)
    Public Delegate Sub ManufactureIssueCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub ManufactureOrderCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub ManufactureReturnCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub NoResultProductSearchEventHandler(e As NoResultProductSearchEventArgs)
    Public Delegate Sub ProductCustomRibbonButtonClickEventHandler(product As Inventory.Product, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub ProductCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    ''' <summary>
    ''' This takes Inventory.Enquiry.Product, a different type from the Inventory.Product used by
    ''' ProductCustomRibbonButtonClickEventHandler. One handler method cannot serve both events.
    ''' </summary>
    Public Delegate Sub ProductEnquiryCustomRibbonButtonClickEventHandler(product As Inventory.Enquiry.Product, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub ProductEnquiryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub QuickProductCustomRibbonButtonClickEventHandler(product As Inventory.Product, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub QuickProductCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub StockAllocationCustomRibbonButtonClickEventHandler(transaction As Inventory.Transaction.AllocateStock, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub StockAllocationCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub StockTransferCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub StocktakeCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    Public Delegate Sub StructuredProductCustomRibbonButtonClickEventHandler(StructuredProduct As Inventory.StructuredProduct, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub StructuredProductCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)
    ''' <summary>
    ''' This takes Inventory.Enquiry.StructuredProduct, not Inventory.StructuredProduct, so enquiry
    ''' and edit click handlers must be written separately.
    ''' </summary>
    Public Delegate Sub StructuredProductEnquiryCustomRibbonButtonClickEventHandler(StructuredProduct As Inventory.Enquiry.StructuredProduct, e As BreakpointCustomRibbonButtonClickEventArgs)
    Public Delegate Sub StructuredProductEnquiryCustomRibbonButtonRegisterEventHandler(sender As Object, e As BreakpointCustomRibbonButtonRegisterEventArgs)

  End Class


End Namespace
