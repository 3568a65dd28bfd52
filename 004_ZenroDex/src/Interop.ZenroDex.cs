/*
 * Declares the managed side of a COM component for import queue items and item collections, so
 * .NET code can call the item methods and subscribe to the events both objects raise. Calls go
 * through the dispatch interface, and each method returns one of the enums at the end of the file.
 * Events follow the COM connection point pattern. An event provider wraps the COM object and, on
 * each handler add, makes a sink helper that it registers with Advise. When the component fires,
 * it calls the sink's method, which forwards to the stored delegate. Removing a handler calls
 * Unadvise, and removing the last one releases the connection point.
 */
namespace ZenroDex
{
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Threading;

    /// <summary>
    /// Dual, dispatchable interface of the item object; every call goes through the COM runtime, so
    /// none of these methods has a managed body.
    /// </summary>
    [ComImport, GuidAttribute("CB25DAFA-6289-443A-83AE-BEA91A1243CD"), TypeLibTypeAttribute(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsImportQueueItem
    {
        [DispId(0x60030014), MethodImpl(MethodImplOptions.InternalCall)]
        void ClearError();
        
        /// <summary>
        /// Results come back as ImportQueueItemReturnCodes rather than bool, so a caller can tell
        /// failure apart from a cancel by the client.
        /// </summary>
        [DispId(0x60030015), MethodImpl(MethodImplOptions.InternalCall)]
        ImportQueueItemReturnCodes Setup();
        
        /// <summary>
        /// Both strings are marshalled as BSTRs in and out, so the component may write new values
        /// back; callers must pass assignable variables, which hold the returned values after the
        /// call.
        /// </summary>
        [DispId(0x60030016), MethodImpl(MethodImplOptions.InternalCall)]
        ImportQueueItemReturnCodes SaveRecord(
            [In, Out, MarshalAs(UnmanagedType.BStr)] ref string BatchNo, 
            [In, Out, MarshalAs(UnmanagedType.BStr)] ref string ImportBatchID, 
            [In] short WriteHandle = -1);
        
        [DispId(0x60030017), MethodImpl(MethodImplOptions.InternalCall)]
        ImportQueueItemReturnCodes Clear();
        
        /// <summary>
        /// When a C# caller leaves WriteHandle out, -1 is passed in its place; the same default is
        /// used by SaveRecord and Process.
        /// </summary>
        [DispId(0x60030018), MethodImpl(MethodImplOptions.InternalCall)]
        ImportQueueItemReturnCodes ConsumeXML(
            [In] short WriteHandle = -1);
        
        [DispId(0x60030019), MethodImpl(MethodImplOptions.InternalCall)]
        ImportQueueItemReturnCodes Process(
            [In] short WriteHandle = -1);
        
        /// <summary>
        /// Unlike SaveRecord, both keys are passed in only, so the caller's strings are never
        /// changed by this call.
        /// </summary>
        [DispId(0x6003001b), MethodImpl(MethodImplOptions.InternalCall)]
        ImportQueueItemReturnCodes ReadRecord(
            [In, MarshalAs(UnmanagedType.BStr)] string ItemNo, 
            [In, MarshalAs(UnmanagedType.BStr)] string BatchNo);
    }

    /// <summary>
    /// Sink object handed to the connection point in Advise; COM calls its methods when the item
    /// object fires an event. Each instance carries at most one delegate, so it forwards only the
    /// event it was made for.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsImportQueueItem_SinkHelper : __clsImportQueueItem
    {
        /// <summary>
        /// Cookie returned by Advise for this sink; Unadvise needs the same value to detach exactly
        /// this registration.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Set only when this helper was made for the save-completed event; otherwise it stays null
        /// and that event is ignored by this sink.
        /// </summary>
        public __clsImportQueueItem_ImportQueueItemSaveCompletedEventHandler m_ImportQueueItemSaveCompletedDelegate;
        
        public __clsImportQueueItem_ImportQueueItemProcessCompletedEventHandler m_ImportQueueItemProcessCompletedDelegate;
        
        /// <summary>
        /// Raised by the component through the source interface; with no delegate stored, the call
        /// does nothing, which is the normal case for sinks made for the other event.
        /// </summary>
        public void ImportQueueItemSaveCompleted()
        {
            if (this.m_ImportQueueItemSaveCompletedDelegate != null)
            {
                this.m_ImportQueueItemSaveCompletedDelegate();
            }
        }
        
        /// <summary>
        /// The error text from the component is passed to the handler unchanged; this sink does not
        /// check it or turn it into an exception.
        /// </summary>
        public void ImportQueueItemProcessCompleted(string ImportErrorMessage)
        {
            if (this.m_ImportQueueItemProcessCompletedDelegate != null)
            {
                this.m_ImportQueueItemProcessCompletedDelegate(ImportErrorMessage);
            }
        }
        
        /// <summary>
        /// Starts with no cookie and no delegates; the event provider fills in the cookie and
        /// exactly one delegate after Advise succeeds.
        /// </summary>
        internal __clsImportQueueItem_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ImportQueueItemSaveCompletedDelegate = null;
            this.m_ImportQueueItemProcessCompletedDelegate = null;
        }
    }

    [ComVisible(false)]
    public delegate void __clsImportQueueItem_ImportQueueItemSaveCompletedEventHandler();

    /// <summary>
    /// The handler receives the error message as a managed string, converted from the BSTR the
    /// component sends.
    /// </summary>
    [ComVisible(false)]
    public delegate void __clsImportQueueItem_ImportQueueItemProcessCompletedEventHandler(
        [In, MarshalAs(UnmanagedType.BStr)] string ImportErrorMessage);

    /// <summary>
    /// Outgoing event interface of the item object, the one the sink helper implements; the
    /// dispatch ids 1 and 2 pick which sink method COM calls.
    /// </summary>
    [ComImport, Guid("EC5A83F1-C108-4AEA-B263-A1E33B64F345"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface __clsImportQueueItem
    {
        /// <summary>
        /// PreserveSig keeps the signatures as declared, so no HRESULT is turned into an exception
        /// around these event calls.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ImportQueueItemSaveCompleted();
        
        [DispId(2), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ImportQueueItemProcessCompleted(
            [In, MarshalAs(UnmanagedType.BStr)] string ImportErrorMessage);
    }

    internal sealed partial class __clsImportQueueItem_EventProvider : __clsImportQueueItem_Event, IDisposable
    {
        /// <summary>
        /// Taken from the wrapped COM object in the constructor; the cast fails at once if the
        /// object does not support connection points.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        /// <summary>
        /// Null until the first handler is added, and null again after the last one is removed; add
        /// uses that null to decide whether Init has to run.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Holds one sink helper per handler added, across both events; it is created by Init and
        /// set to null together with the connection point.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// Only stores the container; no connection point is looked up until a handler is added, so
        /// building a provider costs no COM round trip.
        /// </summary>
        public __clsImportQueueItem_EventProvider(object RCWObject)
        {
            this.m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)RCWObject;
        }
        
        /// <summary>
        /// Looks up the connection point and starts an empty list of helpers; called only from add
        /// while the lock is held and the connection point is null.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint connectionPoint = null;
            // The connection point is looked up by the Guid built from these bytes, in the byte
            // order that the Guid byte-array constructor expects.
            Guid uuid = new Guid(new byte[] { 0xf1, 0x83, 90, 0xec, 8, 0xc1, 0xea, 0x4a, 0xb2, 0x63, 0xa1, 0xe3, 0x3b, 100, 0xf3, 0x45 });
            // If the container has no connection point for this Guid, the call fails and the
            // exception leaves the add accessor after the lock is released.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref uuid, out connectionPoint);
            this.m_ConnectionPoint = connectionPoint;
            this.m_aEventSinkHelpers = new ArrayList();
        }
        
        /// <summary>
        /// Each add makes its own sink and its own Advise, so adding the same handler twice gives
        /// two COM registrations and two calls per event.
        /// </summary>
        public event __clsImportQueueItem_ImportQueueItemSaveCompletedEventHandler ImportQueueItemSaveCompleted
        {
            add
            {
                // Locks on the provider itself, so adds and removes for both events are
                // serialized; they share one connection point and one list.
                Monitor.Enter(this);
                try
                {
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    // Advise comes before the delegate is stored, so the cookie is known before
                    // the helper goes into the list that remove searches.
                    __clsImportQueueItem_SinkHelper item = new __clsImportQueueItem_SinkHelper();
                    int pdwCookie = 0;
                    this.m_ConnectionPoint.Advise(item, out pdwCookie);
                    item.m_dwCookie = pdwCookie;
                    item.m_ImportQueueItemSaveCompletedDelegate = value;
                    this.m_aEventSinkHelpers.Add(item);
                }
                finally
                {
                    Monitor.Exit(this);
                }
            }
            // Removes only the first helper whose save delegate equals the given handler; a
            // handler that was never added, or a list that is already null, leaves everything
            // unchanged.
            remove
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_aEventSinkHelpers != null)
                    {
                        // Count is taken before RemoveAt, so it still includes the helper being
                        // removed; for example, a list of one gives count 1, and the last-sink
                        // branch below runs.
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            __clsImportQueueItem_SinkHelper helper = (__clsImportQueueItem_SinkHelper) this.m_aEventSinkHelpers[i];
                            // Helpers made for the other event hold null here and are skipped, so
                            // a process handler can never be removed through this accessor.
                            if ((helper.m_ImportQueueItemSaveCompletedDelegate != null) && helper.m_ImportQueueItemSaveCompletedDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                // Detaches the COM registration with the cookie saved at add time;
                                // after this the component no longer calls that sink.
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // With three helpers, removing one leaves two and keeps the
                                // connection point. With one helper, count is 1, so the connection
                                // point is released and both fields are set to null, and the next
                                // add runs Init again.
                                if (count <= 1)
                                {
                                    Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                // Stops right after the removal, so the loop never reads an index
                                // shifted by RemoveAt or past the list's new end.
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
        }
        
        /// <summary>
        /// Works like the save-completed event, but the sink carries the process delegate; both
        /// kinds of helper share the same list and connection point.
        /// </summary>
        public event __clsImportQueueItem_ImportQueueItemProcessCompletedEventHandler ImportQueueItemProcessCompleted
        {
            add
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    __clsImportQueueItem_SinkHelper item = new __clsImportQueueItem_SinkHelper();
                    int pdwCookie = 0;
                    this.m_ConnectionPoint.Advise(item, out pdwCookie);
                    item.m_dwCookie = pdwCookie;
                    item.m_ImportQueueItemProcessCompletedDelegate = value;
                    this.m_aEventSinkHelpers.Add(item);
                }
                finally
                {
                    Monitor.Exit(this);
                }
            }
            // Matches on the process delegate only; the last-sink rule and single removal work
            // just as they do for the save event.
            remove
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            __clsImportQueueItem_SinkHelper helper = (__clsImportQueueItem_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_ImportQueueItemProcessCompletedDelegate != null) && helper.m_ImportQueueItemProcessCompletedDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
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
        }
        
        /// <summary>
        /// Runs the finalization logic at once, then suppresses the finalizer so the garbage
        /// collector does not run it a second time.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }


    /// <summary>
    /// Outgoing event interface of the collection object; the sink below implements it, and
    /// dispatch ids 1 to 4 pick the sink method that is called.
    /// </summary>
    [ComImport, Guid("328A61D0-E4F9-4D6A-9334-C5D054CE527A"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface __clsImportQueueItems
    {
        /// <summary>
        /// rtnCancel is passed both ways, so a handler can change it and the new value goes back to
        /// the component that fired the event.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ImportQueueItemProcessCompleted(
            [In, MarshalAs(UnmanagedType.BStr)] string ImportErrorMessage,
            [In, MarshalAs(UnmanagedType.BStr)] string Key,
            [In, Out] ref bool rtnCancel);
        
        [DispId(2), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ImportQueueItemsReadCompleted();
        
        [DispId(3), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ImportQueueItemsReadBefore();
        
        [DispId(4), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ImportQueueItemsSaveCompleted();
    }

    /// <summary>
    /// Handlers take rtnCancel by reference; setting it inside the handler is the only way these
    /// events send a value back.
    /// </summary>
    [ComVisible(false)]
    public delegate void __clsImportQueueItems_ImportQueueItemProcessCompletedEventHandler(
        [In, MarshalAs(UnmanagedType.BStr)] string ImportErrorMessage,
        [In, MarshalAs(UnmanagedType.BStr)] string Key,
        [In, Out] ref bool rtnCancel);
    [ComVisible(false)]
    public delegate void __clsImportQueueItems_ImportQueueItemsReadCompletedEventHandler();

    [ComVisible(false)]
    public delegate void __clsImportQueueItems_ImportQueueItemsReadBeforeEventHandler();

    [ComVisible(false)]
    public delegate void __clsImportQueueItems_ImportQueueItemsSaveCompletedEventHandler();

    /// <summary>
    /// Sink for the collection events; as with the item sink, each instance stores one of its four
    /// delegates, and calls for the other three do nothing.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsImportQueueItems_SinkHelper : __clsImportQueueItems
    {
        public int m_dwCookie;
        
        public __clsImportQueueItems_ImportQueueItemProcessCompletedEventHandler m_ImportQueueItemProcessCompletedDelegate;
        
        public __clsImportQueueItems_ImportQueueItemsReadCompletedEventHandler m_ImportQueueItemsReadCompletedDelegate;
        
        public __clsImportQueueItems_ImportQueueItemsReadBeforeEventHandler m_ImportQueueItemsReadBeforeDelegate;
        
        public __clsImportQueueItems_ImportQueueItemsSaveCompletedEventHandler m_ImportQueueItemsSaveCompletedDelegate;
        
        /// <summary>
        /// Passes rtnCancel by ref to the delegate, so a change the handler makes reaches the COM
        /// caller; with no delegate stored, the value stays as the component sent it.
        /// </summary>
        public void ImportQueueItemProcessCompleted(string ImportErrorMessage, string Key, ref bool rtnCancel)
        {
            if (this.m_ImportQueueItemProcessCompletedDelegate != null)
            {
                this.m_ImportQueueItemProcessCompletedDelegate(ImportErrorMessage, Key, ref rtnCancel);
            }
        }
        
        public void ImportQueueItemsReadCompleted()
        {
            if (this.m_ImportQueueItemsReadCompletedDelegate != null)
            {
                this.m_ImportQueueItemsReadCompletedDelegate();
            }
        }
        
        public void ImportQueueItemsReadBefore()
        {
            if (this.m_ImportQueueItemsReadBeforeDelegate != null)
            {
                this.m_ImportQueueItemsReadBeforeDelegate();
            }
        }
        
        public void ImportQueueItemsSaveCompleted()
        {
            if (this.m_ImportQueueItemsSaveCompletedDelegate != null)
            {
                this.m_ImportQueueItemsSaveCompletedDelegate();
            }
        }
        
        /// <summary>
        /// Every delegate starts null, and the provider sets exactly one after Advise, which ties
        /// each sink to a single event.
        /// </summary>
        internal __clsImportQueueItems_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ImportQueueItemProcessCompletedDelegate = null;
            this.m_ImportQueueItemsReadCompletedDelegate = null;
            this.m_ImportQueueItemsReadBeforeDelegate = null;
            this.m_ImportQueueItemsSaveCompletedDelegate = null;
        }
    }

    internal sealed partial class __clsImportQueueItems_EventProvider : __clsImportQueueItems_Event, IDisposable
    {
        /// <summary>
        /// Plays the same role as in the item provider: wraps the collection's COM object, and all
        /// four events share this container, one connection point and one list.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        public __clsImportQueueItems_EventProvider(object RCWObject)
        {
            this.m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)RCWObject;
        }
        
        /// <summary>
        /// Same lazy setup as the item provider, but the lookup uses the Guid built from the byte
        /// array below.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint connectionPoint = null;
            // The bytes are read in the order of the Guid byte-array constructor; this Guid picks
            // the connection point for the collection events.
            Guid uuid = new Guid(new byte[] { 0xd0, 0x61, 0x8a, 50, 0xf9, 0xe4, 0x6a, 0x4d, 0x93, 0x34, 0xc5, 0xd0, 0x54, 0xce, 0x52, 0x7a });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref uuid, out connectionPoint);
            this.m_ConnectionPoint = connectionPoint;
            this.m_aEventSinkHelpers = new ArrayList();
        }
        
        /// <summary>
        /// Each add makes a sink and its own Advise call; the shared lock on this provider
        /// serializes it with every other add and remove here.
        /// </summary>
        public event __clsImportQueueItems_ImportQueueItemProcessCompletedEventHandler ImportQueueItemProcessCompleted
        {
            add
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    __clsImportQueueItems_SinkHelper item = new __clsImportQueueItems_SinkHelper();
                    int pdwCookie = 0;
                    this.m_ConnectionPoint.Advise(item, out pdwCookie);
                    item.m_dwCookie = pdwCookie;
                    item.m_ImportQueueItemProcessCompletedDelegate = value;
                    this.m_aEventSinkHelpers.Add(item);
                }
                finally
                {
                    Monitor.Exit(this);
                }
            }
            // Finds the first helper whose process delegate equals the handler, detaches it with
            // its cookie, and releases the connection point when it was the last helper of any
            // kind.
            remove
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            __clsImportQueueItems_SinkHelper helper = (__clsImportQueueItems_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_ImportQueueItemProcessCompletedDelegate != null) && helper.m_ImportQueueItemProcessCompletedDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                // Count holds the size before removal, so this branch runs only
                                // when the list held one helper, whichever of the four events it
                                // served.
                                if (count <= 1)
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
        }
        
        /// <summary>
        /// Same add and remove pattern as the other events, matched on the read-completed delegate.
        /// </summary>
        public event __clsImportQueueItems_ImportQueueItemsReadCompletedEventHandler ImportQueueItemsReadCompleted
        {
            add
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    __clsImportQueueItems_SinkHelper item = new __clsImportQueueItems_SinkHelper();
                    int pdwCookie = 0;
                    this.m_ConnectionPoint.Advise(item, out pdwCookie);
                    item.m_dwCookie = pdwCookie;
                    item.m_ImportQueueItemsReadCompletedDelegate = value;
                    this.m_aEventSinkHelpers.Add(item);
                }
                finally
                {
                    Monitor.Exit(this);
                }
            }
            remove
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            __clsImportQueueItems_SinkHelper helper = (__clsImportQueueItems_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_ImportQueueItemsReadCompletedDelegate != null) && helper.m_ImportQueueItemsReadCompletedDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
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
        }
        
        /// <summary>
        /// Same add and remove pattern, matched on the read-before delegate; there is no cancel
        /// parameter, so handlers cannot stop the read.
        /// </summary>
        public event __clsImportQueueItems_ImportQueueItemsReadBeforeEventHandler ImportQueueItemsReadBefore
        {
            add
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    __clsImportQueueItems_SinkHelper item = new __clsImportQueueItems_SinkHelper();
                    int pdwCookie = 0;
                    this.m_ConnectionPoint.Advise(item, out pdwCookie);
                    item.m_dwCookie = pdwCookie;
                    item.m_ImportQueueItemsReadBeforeDelegate = value;
                    this.m_aEventSinkHelpers.Add(item);
                }
                finally
                {
                    Monitor.Exit(this);
                }
            }
            remove
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            __clsImportQueueItems_SinkHelper helper = (__clsImportQueueItems_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_ImportQueueItemsReadBeforeDelegate != null) && helper.m_ImportQueueItemsReadBeforeDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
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
        }
        
        /// <summary>
        /// Same add and remove pattern, matched on the save-completed delegate of the collection
        /// sink.
        /// </summary>
        public event __clsImportQueueItems_ImportQueueItemsSaveCompletedEventHandler ImportQueueItemsSaveCompleted
        {
            add
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_ConnectionPoint == null)
                    {
                        this.Init();
                    }
                    __clsImportQueueItems_SinkHelper item = new __clsImportQueueItems_SinkHelper();
                    int pdwCookie = 0;
                    this.m_ConnectionPoint.Advise(item, out pdwCookie);
                    item.m_dwCookie = pdwCookie;
                    item.m_ImportQueueItemsSaveCompletedDelegate = value;
                    this.m_aEventSinkHelpers.Add(item);
                }
                finally
                {
                    Monitor.Exit(this);
                }
            }
            // Removing the last handler of any collection event releases the shared connection
            // point, so the next add of any event runs Init again.
            remove
            {
                Monitor.Enter(this);
                try
                {
                    if (this.m_aEventSinkHelpers != null)
                    {
                        int count = this.m_aEventSinkHelpers.Count;
                        for (int i = 0; i < count; i++)
                        {
                            __clsImportQueueItems_SinkHelper helper = (__clsImportQueueItems_SinkHelper) this.m_aEventSinkHelpers[i];
                            if ((helper.m_ImportQueueItemsSaveCompletedDelegate != null) && helper.m_ImportQueueItemsSaveCompletedDelegate.Equals(value))
                            {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                                if (count <= 1)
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
        }
        
        /// <summary>
        /// Works as Dispose does in the item provider: finalization runs now, and the garbage
        /// collector then skips the finalizer.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Success is -1 and a client cancel is 1, so both are nonzero; callers should compare with the
    /// named members instead of treating any nonzero value as success.
    /// </summary>
    [Guid("CDE978BF-51A8-43B0-8B82-5969423D79B1")]
    public enum ImportQueueItemReturnCodes
    {
        e_ImportQueueItemReturnCodeSuccess = -1,
        e_ImportQueueItemReturnCodeFailure = 0,
        e_ImportQueueItemReturnCodeClientCancelled = 1
    }

    /// <summary>
    /// Values 0 to 2 line up with ImportQueueItemStatuses, and -1 selects items of every status.
    /// </summary>
    [Guid("229C4EF4-91A8-403B-B935-4B744FBC0058")]
    public enum ImportQueueItemsReadModes
    {
        e_ImportQueueItemsReadModeAll = -1,
        e_ImportQueueItemsReadModeReadyForImport = 0,
        e_ImportQueueItemsReadModeImportSucceeded = 1,
        e_ImportQueueItemsReadModeImportFailed = 2
    }

    /// <summary>
    /// Uses the same value layout as the item return codes: -1 for success, 0 for failure, 1 for
    /// cancel.
    /// </summary>
    [Guid("4B4051D1-9205-4FA3-A639-13F6F36B5F35")]
    public enum ImportQueueItemsReturnCodes
    {
        e_ImportQueueItemsReturnCodeSuccess = -1,
        e_ImportQueueItemsReturnCodeFailure = 0,
        e_ImportQueueItemsReturnCodeClientCancelled = 1
    }

    /// <summary>
    /// -1 selects every item, and 0 selects items by batch number.
    /// </summary>
    [Guid("B66C9908-C07C-40E5-AEE8-A0BFE08B554E")]
    public enum ImportQueueItemsSeedTypes
    {
        e_ImportQueueItemsSeedTypeAll = -1,
        e_ImportQueueItemsSeedTypeBatchNo = 0
    }

    /// <summary>
    /// The same numbers as the matching read modes, so a status value can be used directly as a
    /// read mode that filters on that status.
    /// </summary>
    [Guid("514B8C32-EDB7-49E7-ADDD-F9C3C47C25DA")]
    public enum ImportQueueItemStatuses
    {
        e_ImportQueueItemReadyForImport = 0,
        e_ImportQueueItemImportSucceeded = 1,
        e_ImportQueueItemImportFailed = 2
    }

    /// <summary>
    /// Record modes are plain values starting at 0, with no "all" member; the one shown in use here
    /// is ImportQueueItemRecordModes itself.
    /// </summary>
    [Guid("E95E8AD6-1C05-4C0F-8242-6EAEB2860B33")]
    public enum ImportQueueItemRecordModes
    {
        e_ImportQueueItemNormalMode = 0,
        e_ImportQueueItemInsertUpdateMode = 1,
        e_ImportQueueItemDeleteMode = 2
    }
}
