/*
 * Connects COM connection-point event sources to .NET delegates, and declares the enums and the
 * dispatch interface that go with them. For each source, an event provider wraps the COM object's
 * IConnectionPointContainer. Each add_ call creates a new sink helper, registers it with Advise
 * and keeps it in a list. Each remove_ call finds the matching helper, detaches it with its cookie
 * and drops it. The connection point is looked up lazily on the first subscription and released
 * when the last tracked helper is removed. The sink helpers receive the calls from the COM source
 * and forward them to whichever delegate they hold.
 */
namespace ZalnoVik
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    /// <summary>
    /// ClassInterface None means no class interface is generated, so COM reaches this object only
    /// through the __clsForms dispatch interface it implements.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsForms_SinkHelper : __clsForms
    {
        /// <summary>
        /// Set by the provider after Advise succeeds. While it is still null, incoming
        /// FormSettingChanged calls are silently ignored.
        /// </summary>
        public __clsForms_FormSettingChangedEventHandler m_FormSettingChangedDelegate;
        /// <summary>
        /// The token returned by Advise for this helper. Unadvise needs it later to detach exactly
        /// this sink and no other.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// Called by the COM source through dispatch ID 1 of __clsForms. It forwards the three
        /// strings unchanged to the stored delegate, if there is one.
        /// </summary>
        public void FormSettingChanged(string Key, string FieldName, string Value)
        {
            if (this.m_FormSettingChangedDelegate != null)
            {
                this.m_FormSettingChangedDelegate(Key, FieldName, Value);
            }
        }

        /// <summary>
        /// Internal, so only this assembly's providers create helpers. Each helper starts with no
        /// handler and a zero cookie until add_FormSettingChanged fills both in.
        /// </summary>
        internal __clsForms_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_FormSettingChangedDelegate = null;
        }
    }

    internal sealed partial class __clsForms_EventProvider : __clsForms_Event, IDisposable
    {
        /// <summary>
        /// The source object cast to IConnectionPointContainer in the constructor. Init uses it to
        /// look up the connection point.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// One helper per successful add call, in subscription order. It is null before the first
        /// add and again after the last remove.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means there are no live subscriptions, and the next add calls Init. It is also the
        /// object released when the last subscription goes.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Asks the container for the connection point that matches the interface id below. It also
        /// starts a fresh helper list, so any helpers from an earlier subscription cycle are
        /// dropped.
        /// </summary>
        private void Init()
        {
            IConnectionPoint ppCP = null;
            Guid riid = new Guid(new byte[] { 
                            0x2b, 2, 0x54, 0xba, 15, 0x75, 0x2a, 0x47, 0x86, 0x47, 0xa3, 0xd6, 0x84, 0xd3, 110, 0x11 
                         });
            // The interface id is passed by ref because the ComTypes signature declares it that
            // way. The returned connection point becomes the target of every Advise and Unadvise
            // that follows.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
            this.m_ConnectionPoint = ppCP;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Each call registers its own sink, so adding the same handler twice gives two sinks and
        /// two callbacks per event. Removing it then takes two remove calls.
        /// </summary>
        public void add_FormSettingChanged(__clsForms_FormSettingChangedEventHandler handler)
        {
            // The lock covers the lazy Init and the list update, so concurrent adds and removes on
            // one provider cannot interleave.
            lock (this)
            {
                // The connection point is looked up only when none is held, either on the first
                // subscription or after the last one was removed.
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsForms_SinkHelper item = new __clsForms_SinkHelper();
                int pdwCookie = 0;
                // Advise starts delivery before the handler is stored below. An event arriving in
                // that gap reaches a helper whose delegate is still null and is skipped. If Advise
                // throws, the helper is never added to the list.
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_FormSettingChangedDelegate = handler;
                // The helper is kept here so a later remove can find it by delegate and read back
                // its cookie.
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// Does nothing if there are no subscriptions or if no helper holds an equal delegate. Only
        /// the first match is removed, even when the same handler was added more than once.
        /// </summary>
        public void remove_FormSettingChanged(__clsForms_FormSettingChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    // The count is taken before any removal. The loop breaks right after the one
                    // removal it makes, so the shrinking list never pushes the index past its end.
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsForms_SinkHelper helper = (__clsForms_SinkHelper) this.m_aEventSinkHelpers[i];
                        // Delegate equality compares the target object and the method, so a newly
                        // built delegate for the same method on the same object still matches.
                        if ((helper.m_FormSettingChangedDelegate != null) && helper.m_FormSettingChangedDelegate.Equals(handler))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // The helper is taken out of the list first, then detached from the
                            // source with the cookie Advise gave it.
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // A count of 1 or less here means the list held only this helper and
                            // is now empty. Example: with helpers for handlers A and B, removing A
                            // sees count 2 and keeps the connection point. Removing B then sees
                            // count 1, which releases it, so the next add runs Init again.
                            if (count <= 1)
                            {
                                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                this.m_ConnectionPoint = null;
                                // Nulling the list makes later remove calls return at once until
                                // an add rebuilds it.
                                this.m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Casting the runtime callable wrapper to IConnectionPointContainer queries the COM object
        /// for that interface, and the cast throws InvalidCastException if the object does not
        /// support it. No connection point is looked up yet.
        /// </summary>
        public __clsForms_EventProvider(object RCWObject)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) RCWObject;
        }

        /// <summary>
        /// Finalize runs the teardown explicitly, then SuppressFinalize stops the garbage collector
        /// from running it a second time for this object.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// One helper implements all five printer callbacks, but each add_ call fills in only one
    /// delegate field. The other four callbacks from the same connection point therefore do nothing
    /// for that helper.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsLogicalPrinters_SinkHelper : __clsLogicalPrinters
    {
        /// <summary>
        /// Only the delegate matching the add_ method that created this helper is non-null. The
        /// remove methods rely on this, testing only the field for their own event.
        /// </summary>
        public __clsLogicalPrinters_ChangedEventHandler m_ChangedDelegate;
        public __clsLogicalPrinters_BeforeRemovedEventHandler m_BeforeRemovedDelegate;
        public __clsLogicalPrinters_RemovedEventHandler m_RemovedDelegate;
        public __clsLogicalPrinters_BeforeAddedEventHandler m_BeforeAddedDelegate;
        public __clsLogicalPrinters_AddedEventHandler m_AddedDelegate;
        public int m_dwCookie;
        /// <summary>
        /// Comment is passed by ref, so a value the handler assigns is written back to this
        /// method's ref parameter.
        /// </summary>
        public void Changed(string PrinterID, ref string Comment)
        {
            if (this.m_ChangedDelegate != null)
            {
                this.m_ChangedDelegate(PrinterID, ref Comment);
            }
        }

        /// <summary>
        /// A handler can set bCancel, and the new value goes back out through this method's ref
        /// parameter. With no handler, bCancel keeps whatever value the caller passed in.
        /// </summary>
        public void BeforeRemoved(string PrinterID, ref bool bCancel)
        {
            if (this.m_BeforeRemovedDelegate != null)
            {
                this.m_BeforeRemovedDelegate(PrinterID, ref bCancel);
            }
        }

        public void Removed(string PrinterID)
        {
            if (this.m_RemovedDelegate != null)
            {
                this.m_RemovedDelegate(PrinterID);
            }
        }

        /// <summary>
        /// All six arguments are by ref, so the handler may rewrite the printer fields and set
        /// either cancel flag before the values flow back out. With no handler, every argument
        /// comes back unchanged.
        /// </summary>
        public void BeforeAdded(ref string PrinterID, ref string Description, ref string Type, ref string Comment, ref bool bCancel, ref bool bCancelInsert)
        {
            if (this.m_BeforeAddedDelegate != null)
            {
                this.m_BeforeAddedDelegate(ref PrinterID, ref Description, ref Type, ref Comment, ref bCancel, ref bCancelInsert);
            }
        }

        public void Added(string PrinterID)
        {
            if (this.m_AddedDelegate != null)
            {
                this.m_AddedDelegate(PrinterID);
            }
        }

        /// <summary>
        /// A new helper has no delegate and a zero cookie. The provider sets exactly one delegate
        /// after Advise succeeds.
        /// </summary>
        internal __clsLogicalPrinters_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ChangedDelegate = null;
            this.m_BeforeRemovedDelegate = null;
            this.m_RemovedDelegate = null;
            this.m_BeforeAddedDelegate = null;
            this.m_AddedDelegate = null;
        }
    }

    internal sealed partial class __clsLogicalPrinters_EventProvider : __clsLogicalPrinters_Event, IDisposable
    {
        /// <summary>
        /// All five printer add/remove pairs share this container, the single connection point and
        /// one helper list.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Looks up the printer event connection point and resets the helper list. It runs when the
        /// first subscription of any of the five printer events arrives while no connection point
        /// is held.
        /// </summary>
        private void Init()
        {
            IConnectionPoint ppCP = null;
            Guid riid = new Guid(new byte[] { 
                             0xda, 0x55, 0x62, 0x77, 0x87, 0xae, 0xf7, 0x42, 0xa2, 0x48, 0xd0, 0x34, 0x8a, 0xad, 0x55, 0x55 
                         });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
            this.m_ConnectionPoint = ppCP;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Registers a sink that reacts only to Changed, even though the connection point will send
        /// it every printer callback.
        /// </summary>
        public void add_Changed(__clsLogicalPrinters_ChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsLogicalPrinters_SinkHelper item = new __clsLogicalPrinters_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_ChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// Walks the shared list but matches only helpers whose Changed delegate is set. A helper
        /// created for a different printer event is never removed here, even if it wraps the same
        /// method.
        /// </summary>
        public void remove_Changed(__clsLogicalPrinters_ChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsLogicalPrinters_SinkHelper helper = (__clsLogicalPrinters_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_ChangedDelegate != null) && helper.m_ChangedDelegate.Equals(handler))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // The count covers helpers for all five printer events. The connection
                            // point is released only when this was the last subscription of any
                            // kind, not just the last Changed one.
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
        }

        /// <summary>
        /// The sink stores a BeforeRemoved handler. Its bCancel value travels back through the
        /// helper's ref parameter.
        /// </summary>
        public void add_BeforeRemoved(__clsLogicalPrinters_BeforeRemovedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsLogicalPrinters_SinkHelper item = new __clsLogicalPrinters_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_BeforeRemovedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// Removes one BeforeRemoved subscription. Other printer subscriptions keep the shared
        /// connection point alive.
        /// </summary>
        public void remove_BeforeRemoved(__clsLogicalPrinters_BeforeRemovedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsLogicalPrinters_SinkHelper helper = (__clsLogicalPrinters_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_BeforeRemovedDelegate != null) && helper.m_BeforeRemovedDelegate.Equals(handler))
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
        }

        /// <summary>
        /// Same lazy-Init-then-Advise sequence as the other adds, with the helper carrying only a
        /// Removed handler.
        /// </summary>
        public void add_Removed(__clsLogicalPrinters_RemovedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsLogicalPrinters_SinkHelper item = new __clsLogicalPrinters_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_RemovedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// A handler that was never added, or was already removed, finds no match, and the list
        /// stays as it is.
        /// </summary>
        public void remove_Removed(__clsLogicalPrinters_RemovedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsLogicalPrinters_SinkHelper helper = (__clsLogicalPrinters_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_RemovedDelegate != null) && helper.m_RemovedDelegate.Equals(handler))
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
        }

        /// <summary>
        /// Subscribes a BeforeAdded handler. The helper passes all six arguments to it by ref.
        /// </summary>
        public void add_BeforeAdded(__clsLogicalPrinters_BeforeAddedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsLogicalPrinters_SinkHelper item = new __clsLogicalPrinters_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_BeforeAddedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// Unadvise uses the cookie saved when this BeforeAdded helper was registered.
        /// </summary>
        public void remove_BeforeAdded(__clsLogicalPrinters_BeforeAddedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsLogicalPrinters_SinkHelper helper = (__clsLogicalPrinters_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_BeforeAddedDelegate != null) && helper.m_BeforeAddedDelegate.Equals(handler))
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
        }

        /// <summary>
        /// Subscribes an Added handler that receives only the printer ID.
        /// </summary>
        public void add_Added(__clsLogicalPrinters_AddedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsLogicalPrinters_SinkHelper item = new __clsLogicalPrinters_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_AddedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// After the last printer subscription of any event is removed, both the connection point
        /// and the list are cleared, so the next add of any event starts over with Init.
        /// </summary>
        public void remove_Added(__clsLogicalPrinters_AddedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsLogicalPrinters_SinkHelper helper = (__clsLogicalPrinters_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_AddedDelegate != null) && helper.m_AddedDelegate.Equals(handler))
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
        }

        /// <summary>
        /// Only stores the container. Nothing is advised until one of the add_ methods runs.
        /// </summary>
        public __clsLogicalPrinters_EventProvider(object RCWObject)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) RCWObject;
        }

        /// <summary>
        /// Explicit cleanup followed by SuppressFinalize, so the finalizer does not run again
        /// later.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Implements both system-profile callbacks, and each instance forwards only the one whose
    /// delegate was set by the add call that created it.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __clsSysProfile_SinkHelper : __clsSysProfile
    {
        public __clsSysProfile_SystemProfileChangedEventHandler m_SystemProfileChangedDelegate;
        public __clsSysProfile_SavedEventHandler m_SavedDelegate;
        public int m_dwCookie;
        /// <summary>
        /// The callback has no arguments. It invokes the stored handler only if this helper was
        /// created by add_SystemProfileChanged.
        /// </summary>
        public void SystemProfileChanged()
        {
            if (this.m_SystemProfileChangedDelegate != null)
            {
                this.m_SystemProfileChangedDelegate();
            }
        }

        /// <summary>
        /// Forwards Saved only when this helper holds a Saved handler, and otherwise returns at
        /// once.
        /// </summary>
        public void Saved()
        {
            if (this.m_SavedDelegate != null)
            {
                this.m_SavedDelegate();
            }
        }

        internal __clsSysProfile_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_SystemProfileChangedDelegate = null;
            this.m_SavedDelegate = null;
        }
    }

    internal sealed partial class __clsSysProfile_EventProvider : __clsSysProfile_Event, IDisposable
    {
        private IConnectionPointContainer m_ConnectionPointContainer;
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Runs on the first SystemProfileChanged or Saved subscription while no connection point
        /// is held. Both events share the connection point and list it sets up.
        /// </summary>
        private void Init()
        {
            IConnectionPoint ppCP = null;
            Guid riid = new Guid(new byte[] { 
                            0x83, 0x4d, 0x53, 0xf9, 0xef, 0xf6, 0x63, 0x48, 0xa3, 0x7c, 0xe5, 0x6a, 0xa3, 0xea, 0xd3, 0x3b 
                         });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
            this.m_ConnectionPoint = ppCP;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Advises a new sink and then stores the handler. Events that arrive before the store are
        /// dropped by the null check in the helper.
        /// </summary>
        public void add_SystemProfileChanged(__clsSysProfile_SystemProfileChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsSysProfile_SinkHelper item = new __clsSysProfile_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_SystemProfileChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// Matches only on the SystemProfileChanged field, so helpers created for Saved are skipped
        /// even when they hold an equal delegate.
        /// </summary>
        public void remove_SystemProfileChanged(__clsSysProfile_SystemProfileChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsSysProfile_SinkHelper helper = (__clsSysProfile_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_SystemProfileChangedDelegate != null) && helper.m_SystemProfileChangedDelegate.Equals(handler))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                            // The count spans both profile events. The connection point is
                            // released only when no subscription of either kind remains.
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
        }

        /// <summary>
        /// Saved subscriptions share the connection point with SystemProfileChanged ones, and each
        /// gets its own sink and cookie.
        /// </summary>
        public void add_Saved(__clsSysProfile_SavedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsSysProfile_SinkHelper item = new __clsSysProfile_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_SavedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// Removes the first Saved helper with an equal delegate, then stops.
        /// </summary>
        public void remove_Saved(__clsSysProfile_SavedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsSysProfile_SinkHelper helper = (__clsSysProfile_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_SavedDelegate != null) && helper.m_SavedDelegate.Equals(handler))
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
        }

        /// <summary>
        /// Casting queries the COM object for IConnectionPointContainer. The connection point
        /// itself is looked up later, in Init.
        /// </summary>
        public __clsSysProfile_EventProvider(object RCWObject)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) RCWObject;
        }

        /// <summary>
        /// Explicit cleanup, after which finalization is suppressed so it does not run twice.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Forwards the single sales-order report callback to whichever handler was attached when this
    /// helper was advised.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __clsSalesOrderReports_SinkHelper : __clsSalesOrderReports
    {
        public __clsSalesOrderReports_SalesOrderReportChangedEventHandler m_SalesOrderReportChangedDelegate;
        public int m_dwCookie;

        /// <summary>
        /// The report name, save setting and title are passed to the handler unchanged. The call
        /// does nothing if no handler is set.
        /// </summary>
        public void SalesOrderReportChanged(string ReportName, string ReportSaveSetting, string ReportTitle)
        {
            if (this.m_SalesOrderReportChangedDelegate != null)
            {
                this.m_SalesOrderReportChangedDelegate(ReportName, ReportSaveSetting, ReportTitle);
            }
        }

        internal __clsSalesOrderReports_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_SalesOrderReportChangedDelegate = null;
        }
    }

    internal sealed partial class __clsSalesOrderReports_EventProvider : __clsSalesOrderReports_Event, IDisposable
    {
        private IConnectionPointContainer m_ConnectionPointContainer;
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Because this source has only one event, the helper list holds only
        /// SalesOrderReportChanged subscriptions.
        /// </summary>
        private void Init()
        {
            IConnectionPoint ppCP = null;
            Guid riid = new Guid(new byte[] { 
                      6, 0xfb, 0x47, 0xed, 60, 80, 0x3b, 0x49, 0x89, 0xdb, 12, 14, 0x2f, 0xcf, 0xb8, 0xfb 
                  });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
            this.m_ConnectionPoint = ppCP;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// A new sink is advised for every call, including repeated calls with the same handler.
        /// </summary>
        public void add_SalesOrderReportChanged(__clsSalesOrderReports_SalesOrderReportChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    this.Init();
                }
                __clsSalesOrderReports_SinkHelper item = new __clsSalesOrderReports_SinkHelper();
                int pdwCookie = 0;
                this.m_ConnectionPoint.Advise(item, out pdwCookie);
                item.m_dwCookie = pdwCookie;
                item.m_SalesOrderReportChangedDelegate = handler;
                this.m_aEventSinkHelpers.Add(item);
            }
        }

        /// <summary>
        /// After the final matching removal, the connection point is released and the list is set
        /// to null. Removes called in that state return without doing anything.
        /// </summary>
        public void remove_SalesOrderReportChanged(__clsSalesOrderReports_SalesOrderReportChangedEventHandler handler)
        {
            lock (this)
            {
                if (this.m_aEventSinkHelpers != null)
                {
                    int count = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        __clsSalesOrderReports_SinkHelper helper = (__clsSalesOrderReports_SinkHelper) this.m_aEventSinkHelpers[i];
                        if ((helper.m_SalesOrderReportChangedDelegate != null) && helper.m_SalesOrderReportChangedDelegate.Equals(handler))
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
        }

        /// <summary>
        /// Only the container is stored here, and subscribing starts with the first add call.
        /// </summary>
        public __clsSalesOrderReports_EventProvider(object RCWObject)
        {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) RCWObject;
        }

        /// <summary>
        /// Runs the cleanup now and then tells the garbage collector to skip the finalizer.
        /// </summary>
        public void Dispose()
        {
            this.Finalize();
            GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// Members are declared out of numeric order, so code must use each member's value and never
    /// rely on its position: Normal is 0, InsertUpdate is 1 and Delete is 2.
    /// </summary>
    [Guid("84BD9B83-B5BD-4782-BCF1-564BB9EF82AC")]
    public enum LogicalPrinterRecordModes
    {
        e_LogicalPrinterInsertUpdateMode = 1,
        e_LogicalPrinterNormalMode = 0,
        e_LogicalPrinterDeleteMode = 2
    }

    /// <summary>
    /// Success is -1, Failure 0 and ClientCancelled 1. Success and ClientCancelled are both
    /// nonzero, so a result must be compared with a named member and not treated as a true/false
    /// flag.
    /// </summary>
    [Guid("7D8DCE67-7AD1-4AC0-909A-13647C2755D6")]
    public enum LogicalPrinterReturnCodes
    {
        e_LogicalPrinterReturnCodeClientCancelled = 1,
        e_LogicalPrinterReturnCodeFailure = 0,
        e_LogicalPrinterReturnCodeSuccess = -1
    }

    /// <summary>
    /// Uses the same -1/0/1 scheme as LogicalPrinterReturnCodes, so results should again be
    /// compared with a specific member and not tested as nonzero.
    /// </summary>
    [Guid("8531C377-8761-4D4C-B256-C1050E18F83C")]
    public enum LogicalPrintersReturnCodes
    {
        e_LogicalPrintersReturnCodeClientCancelled = 1,
        e_LogicalPrintersReturnCodeFailure = 0,
        e_LogicalPrintersReturnCodeSuccess = -1
    }

    /// <summary>
    /// Any is 2, NoBackorder 1 and OnBackorder 0, so the zero default of an unset field means
    /// OnBackorder.
    /// </summary>
    [Guid("D912CC82-83EF-433F-B5F2-6C098FB7F608")]
    public enum SalesOrderReportBackorderStatuses
    {
        e_SalesOrderReportBackorderStatusAny = 2,
        e_SalesOrderReportBackorderStatusNoBackorder = 1,
        e_SalesOrderReportBackorderStatusOnBackorder = 0
    }

    /// <summary>
    /// ShipAndBill is 0 and so is the default value. BillOnComplete is 1 and ShipOnComplete is 2.
    /// </summary>
    [Guid("60D81D6D-A2D3-4079-9D8F-0BF22A54587E")]
    public enum SalesOrderReportBillingType
    {
        e_SalesOrderReportBillingTypeBillOnComplete = 1,
        e_SalesOrderReportBillingTypeShipAndBill = 0,
        e_SalesOrderReportBillingTypeShipOnComplete = 2
    }

    /// <summary>
    /// The two members use different prefixes as declared here, with Cubic at 0 and Weight at 1.
    /// Code has to spell each member exactly as written.
    /// </summary>
    [Guid("D00FAC66-282D-423D-BCD6-C90E1C99A70A")]
    public enum SalesOrderReportRangeTypes
    {
        e_SalesOrderRangeTypeCubic = 0,
        e_SalesOrderReportRangeTypeWeight = 1
    }

    /// <summary>
    /// Retail is 0, Wholesale 1 and Any 2, so an unset value of this type means Retail.
    /// </summary>
    [Guid("DDC25659-BFA4-454B-A0AB-9EDE6EA261A8")]
    public enum SalesOrderReportTradingCategories
    {
        e_SalesOrderReportTradingCategoryAny = 2,
        e_SalesOrderReportTradingCategoryRetail = 0,
        e_SalesOrderReportTradingCategoryWholesale = 1
    }

    /// <summary>
    /// Same -1 success, 0 failure and 1 client-cancelled scheme as the printer return codes.
    /// </summary>
    [Guid("9B0BFB55-AAF7-46C7-9A6A-446BFD92F65B")]
    public enum SystemProfileReturnCodes
    {
        e_SystemProfileReturnCodeClientCancelled = 1,
        e_SystemProfileReturnCodeFailure = 0,
        e_SystemProfileReturnCodeSuccess = -1
    }

    /// <summary>
    /// A dispatch-only interface, so the source calls FormSettingChanged by dispatch ID and not by
    /// vtable slot. __clsForms_SinkHelper implements it to receive those calls.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible), Guid("BA54022B-750F-472A-8647-A3D684D36E11"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface __clsForms
    {
        /// <summary>
        /// DispId 1 is the ID the source invokes, so renaming the method has no effect on delivery,
        /// but changing the ID would stop the sink from receiving calls. All three strings are
        /// marshaled as BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall | MethodImplOptions.PreserveSig), DispId(1)]
        void FormSettingChanged([In, MarshalAs(UnmanagedType.BStr)] string Key, [MarshalAs(UnmanagedType.BStr), In] string FieldName, [MarshalAs(UnmanagedType.BStr), In] string Value);
    }

    /// <summary>
    /// Not exposed to COM. Its signature matches the interface method, so the sink helper can pass
    /// the three strings straight through.
    /// </summary>
    [ComVisible(false)]
    public delegate void __clsForms_FormSettingChangedEventHandler([MarshalAs(UnmanagedType.BStr), In] string Key, [MarshalAs(UnmanagedType.BStr), In] string FieldName, [In, MarshalAs(UnmanagedType.BStr)] string Value);
}
