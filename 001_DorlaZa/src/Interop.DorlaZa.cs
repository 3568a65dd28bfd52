/*
 * Declares managed COM interop types for a search and filter component. The enums and the import
 * classes (`ResultSetColsClass`, `FiltersClass`, `SearchOptionClass`) carry GUIDs so the runtime
 * can map them to the native type library, and their extern members are forwarded by the runtime
 * to the COM object. `CurrentActivity` events work through a connection point.
 * `__StdFunctions_EventProvider` finds the connection point lazily on the first handler added and
 * advises one `__StdFunctions_SinkHelper` per handler. Removing the last handler releases the
 * connection point, so a later add starts over from `Init`.
 */
namespace DorlaZa
{
    using System;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Threading;

    [Guid("216DC03E-9428-45E5-B1F6-CDBD46955046")]
    public enum QuickFilterButtons
    {
        jswStartFrom=1,
        jswStartWith=2,
        jswContains=3
    }
    
    /// <summary>
    /// `DefaultMember("Value")` together with `DispId(0)` on all three accessors makes `Value` the
    /// default property, reached through dispatch id 0 for both reading and writing.
    /// </summary>
    [ComImport, Guid("EB5E4FC8-97EC-40D5-8447-CF96BC09ACE3"), ClassInterface(ClassInterfaceType.None), DefaultMember("Value")]
    public class ResultSetColsClass : _ResultSetCols, ResultSetCols
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0)]
        public extern virtual void set_Value([In, MarshalAs(UnmanagedType.Struct)] ref object Value);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0)]
        public extern virtual void let_Value([In, MarshalAs(UnmanagedType.Struct)] ref object Value);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public extern virtual object get_Value();
    }

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __StdFunctions_SinkHelper : __StdFunctions
    {
        /// <summary>
        /// Stays null between `Advise` and the assignment in `add_CurrentActivity`, so events fired
        /// in that window are dropped by the null check below.
        /// </summary>
        public __StdFunctions_CurrentActivityEventHandler m_CurrentActivityDelegate;
        /// <summary>
        /// Holds the cookie returned by `Advise`, which `remove_CurrentActivity` passes back to
        /// `Unadvise`.
        /// </summary>
        public int m_dwCookie;
        
        internal __StdFunctions_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_CurrentActivityDelegate = null;
        }
        
        /// <summary>
        /// Because the message is passed by ref, a handler can replace the string and the new value
        /// goes back to the COM caller.
        /// </summary>
        public void CurrentActivity(ref string Message)
        {
            if (this.m_CurrentActivityDelegate != null)
            {
                this.m_CurrentActivityDelegate.Invoke(ref Message);
                return;
            }
        }
    }
    
    internal sealed partial class __StdFunctions_EventProvider : __StdFunctions_Event, IDisposable
    {
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        private System.Collections.ArrayList m_aEventSinkHelpers;
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        public __StdFunctions_EventProvider(object container)
        {
            // The cast throws `InvalidCastException` at construction if the object does not expose
            // `IConnectionPointContainer`.
            this.m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer) container;
        }
        
        public void add_CurrentActivity(__StdFunctions_CurrentActivityEventHandler handler)
        {
            __StdFunctions_SinkHelper helper;
            int cookie;
            // Locks on the provider itself so that `Init` and all changes to the helper list and
            // connection point are serialized between add and remove.
            Monitor.Enter(this);
            try
            {
                // The connection point is null both before the first add and after the last
                // handler is removed, so either case triggers a fresh `Init`.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                helper = new __StdFunctions_SinkHelper();
                // If `Advise` throws, the helper is never added to the list, and the `finally`
                // still releases the lock.
                this.m_ConnectionPoint.Advise(helper, out cookie);
                helper.m_dwCookie = cookie;
                helper.m_CurrentActivityDelegate = handler;
                this.m_aEventSinkHelpers.Add(helper);
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint point;
            // Interface id of the outgoing event interface whose connection point is requested
            // from the container.
            System.Guid iid = new System.Guid(new byte[] { 0xdf, 0xda, 0x89, 0x4b, 0xa2, 0x22, 0x45, 0x4b, 0xbc, 0x61, 0x97, 0xcf, 0x31, 0xc6, 0x9b, 0xc0 });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref iid, out point);
            this.m_ConnectionPoint = point;
            // A new empty list is created here, so any earlier list has already been dropped by
            // `remove_CurrentActivity`.
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        public void remove_CurrentActivity(__StdFunctions_CurrentActivityEventHandler handler)
        {
            Monitor.Enter(this);
            try
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    // The count is read before removal. A value of 1 therefore means the list
                    // became empty once the match was removed.
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __StdFunctions_SinkHelper helper = (__StdFunctions_SinkHelper) this.m_aEventSinkHelpers[i];
                        // Delegates compare by target and method. Only the first matching helper
                        // is removed, so a handler added twice needs two removals.
                        if (((helper.m_CurrentActivityDelegate != null) && helper.m_CurrentActivityDelegate.Equals(handler)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // Example: with one handler registered, `count` is 1, so after
                            // `Unadvise` the connection point is released and both fields are
                            // nulled, and the next add calls `Init` again.
                            if (count == 1)
                            {
                                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally
            {
                Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Runs the finalizer's cleanup now and then suppresses finalization so the GC does not run
        /// it a second time.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }

    [ComImport, Guid("759FA9F2-6BB4-4C83-9DE8-F856ED945B1E"), TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None)]
    public class FiltersClass : _Filters, Filters
    {
        /// <summary>
        /// `get_FilterNo` and `set_FilterNo` share dispatch id `0x68030000`, making them the getter
        /// and setter of one property. The setter takes its `short` by ref in and out.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030000)]
        public extern virtual short get_FilterNo();
        
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030000)]
        public extern virtual void set_FilterNo([In, Out] ref short p0);
        
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030001)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public extern virtual object Show();
    }

    [Guid("FDF7FE07-21C4-4469-AB12-7ACAECE13B99")]
    public enum SearchModes
    {
        /// <summary>
        /// Values run from 1 to 17, jump to 30, then continue without gaps. Hex and decimal
        /// literals are mixed, for example `jswLedger=30` is followed by `jswStaff=0x1f`, which is
        /// 31, and the list ends at `0x6b`, which is 107.
        /// </summary>
        jswUnknown=-1,
        jswInventory=1,
        jswDebtors=2,
        jswSalesOrder=3,
        jswTransfer=4,
        jswGeneralLedger=5,
        jswLedgerJournals=6,
        jswDebtorbatchtrans=7,
        jswDebtorAutoTrans=8,
        jswCreditorBatchTrans=9,
        jswCreditorAutoTrans=10,
        jswCreditor=11,
        jswCostChange=12,
        jswPurchaseOrder=13,
        jswDeliveryDocket=14,
        jswPurchaseInvoice=15,
        jswAssembly=16,
        jswCashbook=17,
        jswLedger=30,
        jswStaff=0x1f,
        jswgroup=0x20,
        jswContactPostion=0x21,
        jswCredPayments=0x22,
        jswCreditorClassification=0x23,
        jswFXRate=0x24,
        jswTaxRate=0x25,
        jswWarehouseTransfer=0x26,
        jswGLAutoJournals=0x27,
        jswGLCategory=40,
        jswBackOrderAlloc=0x29,
        jswInventoryClassification=0x2a,
        jswDebtorClassification=0x2b,
        jswInventoryCatagory=0x2c,
        jswDuty=0x2d,
        jswBinLocation=0x2e,
        jswFreight=0x2f,
        jswQuotes=0x30,
        jswSupplierWarehouse=0x31,
        jswPhysicalWarehouse=50,
        jswContacts=0x33,
        jswShipments=0x34,
        jswShipmentBookIns=0x35,
        jswSystemPeriodRollOvers=0x36,
        jswStockTake=0x37,
        jswBankReconciliation=0x38,
        jswStandardCost=0x39,
        jswLogicalWarehouse=0x3a,
        jswMenus=0x3b,
        jswIcons=60,
        jswProfiles=0x3d,
        jswJobCostCode=0x3e,
        jswPriceSchemes=0x3f,
        jswQuoteBatches=0x40,
        jswB2BSalesOrder=0x41,
        jswInventoryCatagory1=0x42,
        jswInventoryCatagory2=0x43,
        jswInventoryCatagory3=0x44,
        jswInventoryCatagory4=0x45,
        jswInventoryCatagory5=70,
        jswSkillLevels=0x47,
        jswSkills=0x48,
        jswDepartments=0x49,
        jswWarehouseTransferOut=0x4a,
        jswWarehouseTransferin=0x4b,
        jswWarrantyItem=0x4c,
        jswMaintenanceAgreement=0x4d,
        jswServiceItem=0x4e,
        jswJobMaintenance=0x4f,
        jswSupplierReturnCredit=80,
        jswSupplierReturnShipping=0x51,
        jswSupplierReturnRequest=0x52,
        jswManufacturingRequisitions=0x53,
        jswBillOfMaterials=0x54,
        jswServiceManager=0x55,
        jswPaymentTypes=0x56,
        jswDebtorSystemProperties=0x57,
        jswDebtorCategory1=0x58,
        jswDebtorCategory2=0x59,
        jswDebtorCategory3=90,
        jswDebtorCategory4=0x5b,
        jswDebtorCategory5=0x5c,
        jswDebtorSystemTemplates=0x5d,
        jswDebtorSystems=0x5e,
        jswSupportPacks=0x5f,
        jswEmailMessages=0x60,
        jswOrderLocations=0x61,
        jswWorkflows=0x62,
        jswTasks=0x63,
        jswTodo=100,
        jswCreditorAllocationBatch=0x65,
        jswRoles=0x66,
        jswScheduledScripts=0x67,
        jswRegions=0x68,
        jswSOBatchPrintSettings=0x69,
        jswEmailTemplates=0x6a,
        jswSerialNumbers=0x6b
    }
    
    [ClassInterface(ClassInterfaceType.None), Guid("0D188C35-064A-4108-A557-19BC783A7173"), TypeLibType(TypeLibTypeFlags.FCanCreate), ComImport]
    public class SearchOptionClass : _SearchOption, SearchOption
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030000)]
        public extern virtual void AddColumn([In, MarshalAs(UnmanagedType.BStr)] string Title, [In] short DataType, [In, MarshalAs(UnmanagedType.BStr)] string DisplayFormat, [In] short WidthPercent, [In] short ReturnOrder);
    }
    
    [Guid("2FEE581A-F2FB-4777-A545-26C8D4EDE12C")]
    public enum SearchOptionSortOrders
    {
        /// <summary>
        /// This is the only member, so every value of this enum, including the default 0, is
        /// `SearchOptionSortOrdersByTitle`.
        /// </summary>
        SearchOptionSortOrdersByTitle=0
    }

    [Guid("9E3BD541-947A-4A9E-8A38-0459CFAA18AE")]
    public enum SortOrderButtons
    {
        /// <summary>
        /// As with `QuickFilterButtons`, the numbering starts at 1, so 0 has no name.
        /// </summary>
        jswAsc=1,
        jswDesc=2
    }

    [Guid("61F6B340-7F83-44AF-8F60-59DC8E620F23")]
    public enum StartUpPositions
    {
        /// <summary>
        /// Because this member is 0, an unassigned `StartUpPositions` reads as `Automatic`.
        /// </summary>
        Automatic=0,
        Manual=1
    }
}
