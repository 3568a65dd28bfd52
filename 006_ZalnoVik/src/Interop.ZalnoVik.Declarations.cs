namespace ZalnoVik
{
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interfaces: each default interface under its class's own name, with the events of the
    /// class's source interface where it has one.
    /// </summary>
    [ComImport, Guid("3865F582-F5BA-4476-BCBD-C12ECA9EB11C"), CoClass(typeof(clsFormClass))]
    public interface clsForm : _clsForm
    {
    }

    [ComImport, Guid("55166EAA-A096-437C-BB46-014840D01831"), CoClass(typeof(clsFormsClass))]
    public interface clsForms : _clsForms, __clsForms_Event
    {
    }

    [ComImport, Guid("5CB7A119-BD92-44FD-9702-8FF2ABE11F71"), CoClass(typeof(clsLogicalPrinterClass))]
    public interface clsLogicalPrinter : _clsLogicalPrinter
    {
    }

    [ComImport, Guid("D36BA1B7-F41B-4AA1-B678-E1271D9DA77A"), CoClass(typeof(clsLogicalPrintersClass))]
    public interface clsLogicalPrinters : _clsLogicalPrinters, __clsLogicalPrinters_Event
    {
    }

    [ComImport, Guid("9D87A42E-BB82-468A-8AFF-BF6D9DBA91C6"), CoClass(typeof(clsSalesOrderReportClass))]
    public interface clsSalesOrderReport : _clsSalesOrderReport
    {
    }

    /// <summary>
    /// The system profile, as other components hand it on (BralaZo's purchase order). Nothing here
    /// calls a member of it beyond its events, so it carries only those.
    /// </summary>
    [ComImport, Guid("132C5305-4069-4F5B-8C13-2C1E104AAA50")]
    public interface clsSysProfile : __clsSysProfile_Event
    {
    }

    /// <summary>
    /// Default interface of clsLogicalPrintersClass, with the members that class implements.
    /// </summary>
    [ComImport, Guid("D36BA1B7-F41B-4AA1-B678-E1271D9DA77A"), TypeLibType(4304)]
    public interface _clsLogicalPrinters : IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809349)]
        void CleanUp();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809350)]
        void RaiseChangedEvent([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string FieldName);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809352)]
        [return: MarshalAs(UnmanagedType.Interface)]
        clsLogicalPrinter GetLogicalPrinterFromName([In, MarshalAs(UnmanagedType.BStr)] string LogicalPrinterName);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809353)]
        [return: MarshalAs(UnmanagedType.Interface)]
        clsLogicalPrinter GetDefaultLogicalPrinter();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809355)]
        void Setup();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809356)]
        LogicalPrintersReturnCodes AddLogicalPrinter([In, MarshalAs(UnmanagedType.BStr)] string LogicalPrinterName, [In, MarshalAs(UnmanagedType.BStr)] string DeviceName, [In, MarshalAs(UnmanagedType.BStr)] string DriverName, [In, MarshalAs(UnmanagedType.BStr)] string Port, [In] bool Default, [In, Out, Optional, MarshalAs(UnmanagedType.BStr)] ref string NewKey);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809357)]
        void ClearError();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809361)]
        LogicalPrintersReturnCodes RemoveLogicalPrinter([In, MarshalAs(UnmanagedType.BStr)] string Key);
    }

    /// <summary>
    /// Source (event) interfaces; their IIDs are the ones the event providers look up. The DispIds
    /// follow the order of the events in the sink helpers.
    /// </summary>
    [ComImport, Guid("776255DA-AE87-42F7-A248-D0348AAD5555"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface __clsLogicalPrinters
    {
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(1)]
        void Changed([In, MarshalAs(UnmanagedType.BStr)] string PrinterID, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Comment);
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(2)]
        void BeforeRemoved([In, MarshalAs(UnmanagedType.BStr)] string PrinterID, [In, Out] ref bool bCancel);
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(3)]
        void Removed([In, MarshalAs(UnmanagedType.BStr)] string PrinterID);
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(4)]
        void BeforeAdded([In, Out, MarshalAs(UnmanagedType.BStr)] ref string PrinterID, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Description, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Type, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Comment, [In, Out] ref bool bCancel, [In, Out] ref bool bCancelInsert);
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(5)]
        void Added([In, MarshalAs(UnmanagedType.BStr)] string PrinterID);
    }

    [ComImport, Guid("ED47FB06-503C-493B-89DB-0C0E2FCFB8FB"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)]
    public interface __clsSalesOrderReports
    {
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(1)]
        void SalesOrderReportChanged([In, MarshalAs(UnmanagedType.BStr)] string ReportName, [In, MarshalAs(UnmanagedType.BStr)] string ReportSaveSetting, [In, MarshalAs(UnmanagedType.BStr)] string ReportTitle);
    }

    [ComVisible(false)]
    public delegate void __clsLogicalPrinters_ChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PrinterID, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Comment);

    [ComVisible(false)]
    public delegate void __clsLogicalPrinters_BeforeRemovedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PrinterID, [In, Out] ref bool bCancel);

    [ComVisible(false)]
    public delegate void __clsLogicalPrinters_RemovedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PrinterID);

    [ComVisible(false)]
    public delegate void __clsLogicalPrinters_BeforeAddedEventHandler([In, Out, MarshalAs(UnmanagedType.BStr)] ref string PrinterID, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Description, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Type, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Comment, [In, Out] ref bool bCancel, [In, Out] ref bool bCancelInsert);

    [ComVisible(false)]
    public delegate void __clsLogicalPrinters_AddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PrinterID);

    [ComVisible(false)]
    public delegate void __clsSalesOrderReports_SalesOrderReportChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string ReportName, [In, MarshalAs(UnmanagedType.BStr)] string ReportSaveSetting, [In, MarshalAs(UnmanagedType.BStr)] string ReportTitle);

    /// <summary>
    /// Managed event interfaces; each event provider connects a handler to the component through a
    /// sink helper.
    /// </summary>
    [ComEventInterface(typeof(__clsForms), typeof(__clsForms_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsForms_Event
    {
        void add_FormSettingChanged(__clsForms_FormSettingChangedEventHandler handler);
        void remove_FormSettingChanged(__clsForms_FormSettingChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsLogicalPrinters), typeof(__clsLogicalPrinters_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsLogicalPrinters_Event
    {
        void add_Changed(__clsLogicalPrinters_ChangedEventHandler handler);
        void remove_Changed(__clsLogicalPrinters_ChangedEventHandler handler);
        void add_BeforeRemoved(__clsLogicalPrinters_BeforeRemovedEventHandler handler);
        void remove_BeforeRemoved(__clsLogicalPrinters_BeforeRemovedEventHandler handler);
        void add_Removed(__clsLogicalPrinters_RemovedEventHandler handler);
        void remove_Removed(__clsLogicalPrinters_RemovedEventHandler handler);
        void add_BeforeAdded(__clsLogicalPrinters_BeforeAddedEventHandler handler);
        void remove_BeforeAdded(__clsLogicalPrinters_BeforeAddedEventHandler handler);
        void add_Added(__clsLogicalPrinters_AddedEventHandler handler);
        void remove_Added(__clsLogicalPrinters_AddedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsSysProfile), typeof(__clsSysProfile_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsSysProfile_Event
    {
        void add_SystemProfileChanged(__clsSysProfile_SystemProfileChangedEventHandler handler);
        void remove_SystemProfileChanged(__clsSysProfile_SystemProfileChangedEventHandler handler);
        void add_Saved(__clsSysProfile_SavedEventHandler handler);
        void remove_Saved(__clsSysProfile_SavedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsSalesOrderReports), typeof(__clsSalesOrderReports_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsSalesOrderReports_Event
    {
        void add_SalesOrderReportChanged(__clsSalesOrderReports_SalesOrderReportChangedEventHandler handler);
        void remove_SalesOrderReportChanged(__clsSalesOrderReports_SalesOrderReportChangedEventHandler handler);
    }

#pragma warning disable CS0465 // plain methods that Dispose calls by name, not destructors
    internal sealed partial class __clsForms_EventProvider
    {
        /// <summary>
        /// The cleanup that Dispose runs: unadvises every sink still attached and releases the
        /// connection point.
        /// </summary>
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsForms_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsLogicalPrinters_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsLogicalPrinters_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsSysProfile_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsSysProfile_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsSalesOrderReports_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsSalesOrderReports_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }
#pragma warning restore CS0465
}
