#pragma warning disable 1591

namespace BralaZo
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// FHidden hides this class from type-library browsers, and ClassInterfaceType.None stops a
    /// class interface from being generated, so COM sees this object only through __clsDocument.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsDocument_SinkHelper : __clsDocument
    {
        
        /// <summary>
        /// Set by the provider just after Advise succeeds. It stays null if a null handler was
        /// added.
        /// </summary>
        public __clsDocument_ChangedEventHandler m_ChangedDelegate;
        
        /// <summary>
        /// The cookie returned by Advise, which the provider later passes to Unadvise. It is 0
        /// until Advise has returned.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// The COM source invokes this through dispatch. Because FieldName is by ref, a handler
        /// that reassigns it sends the new string back to the source. With no delegate the string
        /// comes back unchanged.
        /// </summary>
        public void Changed(ref string FieldName)
        {
            // The provider advises the helper before it assigns the delegate. A callback that
            // arrives in that gap finds null here and is dropped instead of throwing.
            if ((this.m_ChangedDelegate != null))
            {
                this.m_ChangedDelegate(ref FieldName);
            }
        }

        /// <summary>
        /// Internal, so only the providers in this assembly create helpers. Each helper is advised
        /// once and serves exactly one handler.
        /// </summary>
        internal __clsDocument_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ChangedDelegate = null;
        }
    }

    internal sealed partial class __clsDocument_EventProvider : __clsDocument_Event, System.IDisposable
    {
        
        /// <summary>
        /// Set once by the constructor and only read by Init. It must not be null before the first
        /// add.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        /// <summary>
        /// Holds one sink helper per added handler, in the order they were added. It is null before
        /// the first add and after the last helper is removed, which remove_Changed checks for.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        /// <summary>
        /// A null value means the provider is not connected. add_Changed tests it to decide whether
        /// Init must run first.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// Init is called only from add_Changed while the lock is held. It asks the container for
        /// the connection point of the event interface and starts an empty helper list. The call
        /// declares no HRESULT return, so a failing lookup surfaces as an exception,
        /// m_ConnectionPoint stays null, and the next add tries again.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            // The sixteen bytes form the interface ID passed to FindConnectionPoint. The source
            // must expose a connection point for that ID.
            System.Guid tempGuid = new System.Guid(new byte[]
            {
                16,
                238,
                179,
                21,
                59,
                131,
                182,
                74,
                145,
                49,
                144,
                165,
                77,
                223,
                100,
                27
            });
            // The result goes into a local first, so the field is assigned only after the call
            // returns normally.
            this.m_ConnectionPointContainer.FindConnectionPoint(ref tempGuid, out tempConnectionPoint);
            this.m_ConnectionPoint = tempConnectionPoint;
            // The list is created here rather than in the constructor, so a provider that was torn
            // down and initialized again starts with an empty list.
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// Every call creates and advises its own helper, even when the same delegate is passed
        /// twice. Adding one handler twice therefore makes each event call it twice, and it takes
        /// two removes to stop it.
        /// </summary>
        public void add_Changed(__clsDocument_ChangedEventHandler NewEvent)
        {
            // The lock on the provider instance keeps Init, add and remove from interleaving. The
            // finally block releases it even when Init or Advise throws.
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    Init();
                }
                __clsDocument_SinkHelper tempSinkHelper = new __clsDocument_SinkHelper();
                int tempCookie = 0;
                // Advise runs before the helper is added to the list. If Advise throws, the list
                // holds nothing that would need undoing.
                this.m_ConnectionPoint.Advise(tempSinkHelper, out tempCookie);
                tempSinkHelper.m_dwCookie = tempCookie;
                // Delegate.Combine with a null second argument returns the first argument. The
                // field therefore holds the exact delegate that remove_Changed later compares with
                // Equals.
                tempSinkHelper.m_ChangedDelegate = ((__clsDocument_ChangedEventHandler)(System.Delegate.Combine(NewEvent, tempSinkHelper.m_ChangedDelegate)));
                this.m_aEventSinkHelpers.Add(tempSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// The method scans the list in order and detaches only the first helper whose delegate
        /// equals OldEvent. Delegate equality compares target and method, so a newly built delegate
        /// for the same method and instance still matches. If nothing matches, the call does
        /// nothing.
        /// </summary>
        public void remove_Changed(__clsDocument_ChangedEventHandler OldEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                // A null list means no handler was ever added or the provider was fully torn down.
                // In either case there is nothing to remove.
                if ((!(this.m_aEventSinkHelpers == null)))
                {
                    // The count is read before RemoveAt. Every path breaks right after the
                    // removal, so the loop never reads the shifted indexes.
                    int oldCount = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < oldCount); i = (i + 1))
                    {
                        __clsDocument_SinkHelper tempSinkHelper = ((__clsDocument_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((tempSinkHelper.m_ChangedDelegate != null) 
                                    && tempSinkHelper.m_ChangedDelegate.Equals(OldEvent)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            // Unadvising with this helper's own cookie stops the source from
                            // calling this helper. Other helpers stay connected.
                            this.m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                            // A count above 1 means other helpers still depend on the connection
                            // point, so it is kept. For example, with three helpers, removing one
                            // leaves two and the point stays; with one helper, the count was 1, so
                            // teardown follows.
                            if ((oldCount > 1))
                            {
                                break;
                            }
                            // Releasing the COM reference and clearing both fields returns the
                            // provider to its initial state. The next add calls Init again.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// The constructor only casts and stores the object and makes no COM calls until the first
        /// add. The cast throws InvalidCastException if the object does not support
        /// IConnectionPointContainer.
        /// </summary>
        public __clsDocument_EventProvider(object ObjectWithEvents)
        {
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(ObjectWithEvents));
        }
        
        /// <summary>
        /// Dispose calls the Finalize method declared on object through reflection, then tells the
        /// garbage collector to skip finalization for this instance.
        /// </summary>
        public void Dispose()
        {
            typeof(object).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            System.GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// One helper type serves all five collection events. Each helper has only the delegate for the
    /// event its add method was called for, so callbacks for the other four events find null and do
    /// nothing.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsDocuments_SinkHelper : __clsDocuments
    {
        
        /// <summary>
        /// Of these five delegate fields, the provider sets exactly one per helper. The other four
        /// stay null, as the constructor leaves them.
        /// </summary>
        public __clsDocuments_ChangedEventHandler m_ChangedDelegate;
        
        public __clsDocuments_AddBeforeEventHandler m_AddBeforeDelegate;
        
        public __clsDocuments_AddedEventHandler m_AddedDelegate;
        
        public __clsDocuments_RemoveBeforeEventHandler m_RemoveBeforeDelegate;
        
        public __clsDocuments_RemovedEventHandler m_RemovedDelegate;

        /// <summary>
        /// This is the cookie from Advise, which is used for Unadvise. It is one per helper,
        /// whichever event the helper serves.
        /// </summary>
        public int m_dwCookie;
        
        /// <summary>
        /// Both strings arrive by value, so a handler cannot send changes back for this event.
        /// </summary>
        public void Changed(string DocumentType, string FieldName)
        {
            if ((this.m_ChangedDelegate != null))
            {
                this.m_ChangedDelegate(DocumentType, FieldName);
            }
        }
        
        /// <summary>
        /// Cancel is by ref. A handler that sets it to true passes that back to the source before
        /// the add goes ahead. With no delegate, Cancel keeps the value the source sent.
        /// </summary>
        public void AddBefore(string DocumentType, string JrnlType, string Job, string Cost, string Description, ref bool Cancel)
        {
            if ((this.m_AddBeforeDelegate != null))
            {
                this.m_AddBeforeDelegate(DocumentType, JrnlType, Job, Cost, Description, ref Cancel);
            }
        }
        
        /// <summary>
        /// Unlike AddBefore, this takes no Cancel argument, so a handler cannot send anything back.
        /// </summary>
        public void Added(string DocumentType)
        {
            if ((this.m_AddedDelegate != null))
            {
                this.m_AddedDelegate(DocumentType);
            }
        }
        
        /// <summary>
        /// This works the same way as AddBefore. A handler can set Cancel to true to report refusal
        /// back to the source.
        /// </summary>
        public void RemoveBefore(string DocumentType, ref bool Cancel)
        {
            if ((this.m_RemoveBeforeDelegate != null))
            {
                this.m_RemoveBeforeDelegate(DocumentType, ref Cancel);
            }
        }
        
        public void Removed(string DocumentType)
        {
            if ((this.m_RemovedDelegate != null))
            {
                this.m_RemovedDelegate(DocumentType);
            }
        }
        
        /// <summary>
        /// All fields start empty. The provider fills in the cookie and one delegate after Advise.
        /// </summary>
        internal __clsDocuments_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ChangedDelegate = null;
            this.m_AddBeforeDelegate = null;
            this.m_AddedDelegate = null;
            this.m_RemoveBeforeDelegate = null;
            this.m_RemovedDelegate = null;
        }
    }

    internal sealed partial class __clsDocuments_EventProvider : __clsDocuments_Event, System.IDisposable
    {
        
        /// <summary>
        /// These three fields work as they do in the single-document provider. They are shared by
        /// all five events, so one connection point and one list serve every handler.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        
        private System.Collections.ArrayList m_aEventSinkHelpers;
        
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        
        /// <summary>
        /// This is the same lookup as the single-document provider's Init, with a different
        /// interface ID. Any of the five add methods can trigger it.
        /// </summary>
        private void Init()
        {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint tempConnectionPoint = null;
            System.Guid tempGuid = new System.Guid(new byte[]
            {
                40,
                169,
                232,
                48,
                178,
                202,
                233,
                78,
                157,
                165,
                85,
                39,
                93,
                94,
                253,
                230
            });
            this.m_ConnectionPointContainer.FindConnectionPoint(ref tempGuid, out tempConnectionPoint);
            this.m_ConnectionPoint = tempConnectionPoint;
            this.m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        
        /// <summary>
        /// This follows the same add pattern: initialize on first use, advise a new helper, record
        /// the cookie, then store the delegate in the Changed slot only.
        /// </summary>
        public void add_Changed(__clsDocuments_ChangedEventHandler NewEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    Init();
                }
                __clsDocuments_SinkHelper tempSinkHelper = new __clsDocuments_SinkHelper();
                int tempCookie = 0;
                this.m_ConnectionPoint.Advise(tempSinkHelper, out tempCookie);
                tempSinkHelper.m_dwCookie = tempCookie;
                tempSinkHelper.m_ChangedDelegate = ((__clsDocuments_ChangedEventHandler)(System.Delegate.Combine(NewEvent, tempSinkHelper.m_ChangedDelegate)));
                this.m_aEventSinkHelpers.Add(tempSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// Only helpers whose Changed delegate is set can match. The count covers helpers of all
        /// five events, so the connection point is released only when the last helper of any kind
        /// goes. For example, with one Changed and one Added helper, removing Changed sees a count
        /// of 2 and keeps the point.
        /// </summary>
        public void remove_Changed(__clsDocuments_ChangedEventHandler OldEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((!(this.m_aEventSinkHelpers == null)))
                {
                    int oldCount = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < oldCount); i = (i + 1))
                    {
                        __clsDocuments_SinkHelper tempSinkHelper = ((__clsDocuments_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((tempSinkHelper.m_ChangedDelegate != null) 
                                    && tempSinkHelper.m_ChangedDelegate.Equals(OldEvent)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                            if ((oldCount > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This adds a new helper whose only delegate is AddBefore. The source gets a separate
        /// advise for each handler.
        /// </summary>
        public void add_AddBefore(__clsDocuments_AddBeforeEventHandler NewEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    Init();
                }
                __clsDocuments_SinkHelper tempSinkHelper = new __clsDocuments_SinkHelper();
                int tempCookie = 0;
                this.m_ConnectionPoint.Advise(tempSinkHelper, out tempCookie);
                tempSinkHelper.m_dwCookie = tempCookie;
                tempSinkHelper.m_AddBeforeDelegate = ((__clsDocuments_AddBeforeEventHandler)(System.Delegate.Combine(NewEvent, tempSinkHelper.m_AddBeforeDelegate)));
                this.m_aEventSinkHelpers.Add(tempSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This matches only on the AddBefore slot. Helpers for other events are skipped even if
        /// they hold an equal delegate object.
        /// </summary>
        public void remove_AddBefore(__clsDocuments_AddBeforeEventHandler OldEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((!(this.m_aEventSinkHelpers == null)))
                {
                    int oldCount = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < oldCount); i = (i + 1))
                    {
                        __clsDocuments_SinkHelper tempSinkHelper = ((__clsDocuments_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((tempSinkHelper.m_AddBeforeDelegate != null) 
                                    && tempSinkHelper.m_AddBeforeDelegate.Equals(OldEvent)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                            if ((oldCount > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This follows the same pattern, with the delegate placed in the Added slot.
        /// </summary>
        public void add_Added(__clsDocuments_AddedEventHandler NewEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    Init();
                }
                __clsDocuments_SinkHelper tempSinkHelper = new __clsDocuments_SinkHelper();
                int tempCookie = 0;
                this.m_ConnectionPoint.Advise(tempSinkHelper, out tempCookie);
                tempSinkHelper.m_dwCookie = tempCookie;
                tempSinkHelper.m_AddedDelegate = ((__clsDocuments_AddedEventHandler)(System.Delegate.Combine(NewEvent, tempSinkHelper.m_AddedDelegate)));
                this.m_aEventSinkHelpers.Add(tempSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This detaches the first helper whose Added delegate equals OldEvent. Teardown follows
        /// only if it was the last helper of any kind.
        /// </summary>
        public void remove_Added(__clsDocuments_AddedEventHandler OldEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((!(this.m_aEventSinkHelpers == null)))
                {
                    int oldCount = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < oldCount); i = (i + 1))
                    {
                        __clsDocuments_SinkHelper tempSinkHelper = ((__clsDocuments_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((tempSinkHelper.m_AddedDelegate != null) 
                                    && tempSinkHelper.m_AddedDelegate.Equals(OldEvent)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                            if ((oldCount > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This follows the same pattern, with the delegate placed in the RemoveBefore slot.
        /// </summary>
        public void add_RemoveBefore(__clsDocuments_RemoveBeforeEventHandler NewEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    Init();
                }
                __clsDocuments_SinkHelper tempSinkHelper = new __clsDocuments_SinkHelper();
                int tempCookie = 0;
                this.m_ConnectionPoint.Advise(tempSinkHelper, out tempCookie);
                tempSinkHelper.m_dwCookie = tempCookie;
                tempSinkHelper.m_RemoveBeforeDelegate = ((__clsDocuments_RemoveBeforeEventHandler)(System.Delegate.Combine(NewEvent, tempSinkHelper.m_RemoveBeforeDelegate)));
                this.m_aEventSinkHelpers.Add(tempSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This matches only on the RemoveBefore slot. Removing a handler that was never added
        /// leaves everything as it was.
        /// </summary>
        public void remove_RemoveBefore(__clsDocuments_RemoveBeforeEventHandler OldEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((!(this.m_aEventSinkHelpers == null)))
                {
                    int oldCount = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < oldCount); i = (i + 1))
                    {
                        __clsDocuments_SinkHelper tempSinkHelper = ((__clsDocuments_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((tempSinkHelper.m_RemoveBeforeDelegate != null) 
                                    && tempSinkHelper.m_RemoveBeforeDelegate.Equals(OldEvent)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                            if ((oldCount > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This follows the same pattern, with the delegate placed in the Removed slot.
        /// </summary>
        public void add_Removed(__clsDocuments_RemovedEventHandler NewEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((this.m_ConnectionPoint == null))
                {
                    Init();
                }
                __clsDocuments_SinkHelper tempSinkHelper = new __clsDocuments_SinkHelper();
                int tempCookie = 0;
                this.m_ConnectionPoint.Advise(tempSinkHelper, out tempCookie);
                tempSinkHelper.m_dwCookie = tempCookie;
                tempSinkHelper.m_RemovedDelegate = ((__clsDocuments_RemovedEventHandler)(System.Delegate.Combine(NewEvent, tempSinkHelper.m_RemovedDelegate)));
                this.m_aEventSinkHelpers.Add(tempSinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// This detaches the first helper whose Removed delegate equals OldEvent. When the list
        /// held only that helper, it also releases the connection point.
        /// </summary>
        public void remove_Removed(__clsDocuments_RemovedEventHandler OldEvent)
        {
            System.Threading.Monitor.Enter(this);
            try
            {
                if ((!(this.m_aEventSinkHelpers == null)))
                {
                    int oldCount = this.m_aEventSinkHelpers.Count;
                    for (int i = 0; (i < oldCount); i = (i + 1))
                    {
                        __clsDocuments_SinkHelper tempSinkHelper = ((__clsDocuments_SinkHelper)(this.m_aEventSinkHelpers[i]));
                        if (((tempSinkHelper.m_RemovedDelegate != null) 
                                    && tempSinkHelper.m_RemovedDelegate.Equals(OldEvent)))
                        {
                            this.m_aEventSinkHelpers.RemoveAt(i);
                            this.m_ConnectionPoint.Unadvise(tempSinkHelper.m_dwCookie);
                            if ((oldCount > 1))
                            {
                                break;
                            }
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(this.m_ConnectionPoint);
                            this.m_ConnectionPoint = null;
                            this.m_aEventSinkHelpers = null;
                            break;
                        }
                    }
                }
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }
        
        /// <summary>
        /// The constructor stores the cast source and makes no COM calls until the first add.
        /// </summary>
        public __clsDocuments_EventProvider(object ObjectWithEvents)
        {
            m_ConnectionPointContainer = ((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(ObjectWithEvents));
        }
        
        /// <summary>
        /// This is the same reflection-based Dispose as the single-document provider.
        /// </summary>
        public void Dispose()
        {
            typeof(object).GetMethod("Finalize", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(this, null);
            System.GC.SuppressFinalize(this);
        }
    }

    /// <summary>
    /// ComVisible(false) keeps this delegate out of COM type information. FieldName is marshalled
    /// as a BSTR in both directions, so a handler's reassignment reaches the caller.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __clsDocument_ChangedEventHandler([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string FieldName);
    
    /// <summary>
    /// Both strings are inbound BSTRs. The signature matches the CustomSettingChanged method of
    /// __clsCustomSettings.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __clsCustomSettings_CustomSettingChangedEventHandler([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string Key, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string FieldName);
    
    /// <summary>
    /// This carries a single inbound BSTR and matches CustomSettingChanged on __clsCustomSetting.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __clsCustomSetting_CustomSettingChangedEventHandler([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] [System.Runtime.InteropServices.In()] string FieldName);
    
    /// <summary>
    /// Cancel is marshalled both in and out, so a handler that sets it to true reports that back to
    /// the caller.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __clsDocumentTypes_DocumentTypesReadBeforeEventHandler([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.Out()] ref bool Cancel);
    
    /// <summary>
    /// This delegate takes no arguments and matches DocumentTypesReadCompleted.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __clsDocumentTypes_DocumentTypesReadCompletedEventHandler();
    
    /// <summary>
    /// Success is -1 and failure is 0. A test for nonzero cannot tell success from ClientCancelled
    /// (1), so compare against the named member.
    /// </summary>
    [System.Runtime.InteropServices.Guid("32084034-20BC-444A-AD2C-214B1866E602")]
    public enum DocumentReturnCodes
    {
        e_DocumentReturnCodeSuccess = -1,
        e_DocumentReturnCodeFailure = 0,
        e_DocumentReturnCodeClientCancelled = 1,
    }
    
    /// <summary>
    /// This matches DocumentTypeChanged on __clsDocumentTypes. Key and FieldName are both inbound
    /// BSTRs.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __clsDocumentTypes_DocumentTypeChangedEventHandler([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string Key, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)] string FieldName);
    
    /// <summary>
    /// This uses the same -1, 0, 1 scheme as DocumentReturnCodes. Compare against the named
    /// members, not by truthiness.
    /// </summary>
    [System.Runtime.InteropServices.Guid("075BDEC6-9CE0-4E2A-8C9D-742CB56C6D52")]
    public enum DocumentsReturnCodes
    {
        e_DocumentsReturnCodeSuccess = -1,
        e_DocumentsReturnCodeFailure = 0,
        e_DocumentsReturnCodeClientCancelled = 1,
    }
    
    /// <summary>
    /// The values start at 1, so the default value 0 is not a named member.
    /// </summary>
    [System.Runtime.InteropServices.Guid("1C9DC40F-89D3-4380-BE11-816621A74EF0")]
    public enum PurchaseOrderCommitTypes
    {
        e_PurchaseOrderCommitType_FaxPost = 1,
        e_PurchaseOrderCommitType_EfaxEmail = 2,
        e_PurchaseOrderCommitType_EDI = 3,
    }
    
    /// <summary>
    /// Normal is 0, so it is the default value of a new variable of this type.
    /// </summary>
    [System.Runtime.InteropServices.Guid("06DB640D-7FA9-4A7A-9BEB-6D68ED4D0903")]
    public enum CustomSettingRecordModes
    {
        e_CustomSettingNormalMode = 0,
        e_CustomSettingInsertUpdateMode = 1,
        e_CustomSettingDeleteMode = 2,
    }
    
    /// <summary>
    /// Normal is 0, so it is the default value of a new variable of this type.
    /// </summary>
    [System.Runtime.InteropServices.Guid("EA646BD5-A206-49F3-8E6A-1FB13E6E997C")]
    public enum DocumentTypeRecordTypes
    {
        e_DocumentTypeRecordTypeNormal = 0,
        e_DocumentTypeRecordTypeSystem = 1,
        e_DocumentTypeRecordTypeAccessControlLocked = 2,
    }
    
    /// <summary>
    /// There are two triggers: 0 selects a value from ReminderPredefinedSettings and 1 selects a
    /// specific time.
    /// </summary>
    [System.Runtime.InteropServices.Guid("75589905-58C9-409C-8396-056072210710")]
    public enum ReminderTriggers
    {
        e_ReminderTriggerPredefined = 0,
        e_ReminderTriggerSpecific = 1,
    }
    
    /// <summary>
    /// The values are positions in the list, not durations. For example, e_Reminder1Hour is 5, not
    /// 60 minutes, and e_Reminder1Week is 24, so any time offset needs its own mapping.
    /// </summary>
    [System.Runtime.InteropServices.Guid("D994312F-3B53-4064-8B66-20EE4632FC42")]
    public enum ReminderPredefinedSettings
    {
        e_ReminderWhenDue = 0,
        e_Reminder5Min = 1,
        e_Reminder10Min = 2,
        e_Reminder15Min = 3,
        e_Reminder30Min = 4,
        e_Reminder1Hour = 5,
        e_Reminder2Hours = 6,
        e_Reminder3Hours = 7,
        e_Reminder4Hours = 8,
        e_Reminder5Hours = 9,
        e_Reminder6Hours = 10,
        e_Reminder7Hours = 11,
        e_Reminder8Hours = 12,
        e_Reminder9Hours = 13,
        e_Reminder10Hours = 14,
        e_Reminder11Hours = 15,
        e_ReminderHalfDay = 16,
        e_Reminder18Hours = 17,
        e_Reminder1Day = 18,
        e_Reminder2Days = 19,
        e_Reminder3Days = 20,
        e_Reminder4Days = 21,
        e_Reminder5Days = 22,
        e_Reminder6Days = 23,
        e_Reminder1Week = 24,
        e_Reminder2Weeks = 25,
    }
    
    /// <summary>
    /// The values are positions from 0 to 8 and do not encode a day count. For example,
    /// e_FilterNext7days is 4.
    /// </summary>
    [System.Runtime.InteropServices.Guid("D723B959-7031-4B22-8011-03ED52D99E5A")]
    public enum TodoFilters
    {
        e_FilterOverdue = 0,
        e_FilterToday = 1,
        e_FilterTodayPlusOverdue = 2,
        e_FilterTomorrow = 3,
        e_FilterNext7days = 4,
        e_FilterNext7daysPlusOverdue = 5,
        e_FilterThisMonth = 6,
        e_FilterAllOpen = 7,
        e_FilterAllCompleted = 8,
    }
    
    /// <summary>
    /// The numbers rise with priority, so a numeric comparison ranks High above Low and puts NotSet
    /// lowest.
    /// </summary>
    [System.Runtime.InteropServices.Guid("8DCCA20F-E7EC-4C9C-9A63-83BBB73FBB0E")]
    public enum TodoPriorities
    {
        e_TodoPriorityNotSet = 0,
        e_TodoPriorityLow = 1,
        e_TodoPriorityNormal = 2,
        e_TodoPriorityHigh = 3,
    }
    
    /// <summary>
    /// The values run from 0 to 3 with no gaps. e_StatusCompleted is the highest.
    /// </summary>
    [System.Runtime.InteropServices.Guid("9AC06CF0-2C79-46B4-A37A-8C9BCE767B58")]
    public enum TodoStatuses
    {
        e_StatusNotStarted = 0,
        e_StatusInProgress = 1,
        e_StatusOnHold = 2,
        e_StatusCompleted = 3,
    }
    
    /// <summary>
    /// This follows the same scheme as the other return codes: -1 for success, 0 for failure, 1 for
    /// client cancelled.
    /// </summary>
    [System.Runtime.InteropServices.Guid("B6D33CC4-EBBE-4095-BDC9-1C5606CE30CB")]
    public enum DocumentTypesReturnCodes
    {
        e_DocumentTypesReturnCodeSuccess = -1,
        e_DocumentTypesReturnCodeFailure = 0,
        e_DocumentTypesReturnCodeClientCancelled = 1,
    }
    
    /// <summary>
    /// The values skip 4 to 6 and 9. Code must not treat them as contiguous indexes or loop over a
    /// 0 to n range.
    /// </summary>
    [System.Runtime.InteropServices.Guid("B51881FB-DA13-40B9-8C6A-615743C710C7")]
    public enum CustomSettingCellTypes
    {
        e_CustomSettingCellTypeDate = 0,
        e_CustomSettingCellTypeText = 1,
        e_CustomSettingCellTypeFloat = 2,
        e_CustomSettingCellTypeInteger = 3,
        e_CustomSettingCellTypeLookup = 7,
        e_CustomSettingCellTypeCombo = 8,
        e_CustomSettingCellTypeCheckbox = 10,
    }
    
    /// <summary>
    /// Success is -1, so a nonzero test also counts ClientCancelled (1) as success.
    /// </summary>
    [System.Runtime.InteropServices.Guid("33680BEF-6ADD-4E3E-9BB2-2A0AD51250FF")]
    public enum LinesReturnCodes
    {
        e_LinesReturnCodeSuccess = -1,
        e_LinesReturnCodeFailure = 0,
        e_LinesReturnCodeClientCancelled = 1,
    }
    
    /// <summary>
    /// This has the same three modes as the custom-setting and document record modes, with Normal
    /// as 0.
    /// </summary>
    [System.Runtime.InteropServices.Guid("30D7AE1F-FF83-4E98-9971-9DCEC5A654ED")]
    public enum NoteRecordModes
    {
        e_NoteNormalMode = 0,
        e_NoteInsertUpdateMode = 1,
        e_NoteDeleteMode = 2,
    }
    
    /// <summary>
    /// This follows the same return-code scheme as the other return-code types: -1, 0 and 1.
    /// </summary>
    [System.Runtime.InteropServices.Guid("59245FFC-DE71-4176-AA56-B1D55938C4EA")]
    public enum CustomSettingReturnCodes
    {
        e_CustomSettingReturnCodeSuccess = -1,
        e_CustomSettingReturnCodeFailure = 0,
        e_CustomSettingReturnCodeClientCancelled = 1,
    }
    
    /// <summary>
    /// This has the same gaps as CustomSettingCellTypes, at 4 to 6 and 9, with matching values.
    /// </summary>
    [System.Runtime.InteropServices.Guid("90FAC4F5-587B-4E4E-A388-981E239AC41E")]
    public enum CustomSettingsCellTypes
    {
        e_CustomSettingsCellTypeDate = 0,
        e_CustomSettingsCellTypeText = 1,
        e_CustomSettingsCellTypeFloat = 2,
        e_CustomSettingsCellTypeInteger = 3,
        e_CustomSettingsCellTypeLookup = 7,
        e_CustomSettingsCellTypeCombo = 8,
        e_CustomSettingsCellTypeCheckbox = 10,
    }
    
    /// <summary>
    /// Normal is 0, so it is the default value. InsertUpdate is 1 and Delete is 2.
    /// </summary>
    [System.Runtime.InteropServices.Guid("F1F60CB1-2DD7-4C2E-A610-A11552012F4B")]
    public enum DocumentRecordModes
    {
        e_DocumentNormalMode = 0,
        e_DocumentInsertUpdateMode = 1,
        e_DocumentDeleteMode = 2,
    }
    
    /// <summary>
    /// This follows the same return-code scheme as the other return-code types: -1, 0 and 1.
    /// </summary>
    [System.Runtime.InteropServices.Guid("E6001186-7378-444F-989D-4570853F2602")]
    public enum CustomSettingsReturnCodes
    {
        e_CustomSettingsReturnCodeSuccess = -1,
        e_CustomSettingsReturnCodeFailure = 0,
        e_CustomSettingsReturnCodeClientCancelled = 1,
    }
    
    /// <summary>
    /// InterfaceIsIDispatch makes this a dispatch-only interface, so calls are matched by DispId rather
    /// than by vtable order. Changing a DispId breaks delivery of that event.
    /// </summary>
    [Guid("15B3EE10-833B-4AB6-9131-90A54DDF641B")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(4240)]
    [ComImport()]
    public interface __clsDocument
    {
        
        /// <summary>
        /// The source raises Changed by invoking DispId 1. The sink helper's Changed method is what
        /// gets called, and it keeps the by-ref FieldName.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Changed([In, Out(), MarshalAs(UnmanagedType.BStr)] ref string FieldName);
    }
    
    /// <summary>
    /// This is a dispatch-only interface like __clsDocument, so its single event is found by DispId
    /// 1.
    /// </summary>
    [Guid("864F8F25-A3A4-4C9F-9C2B-81AB059303D0")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(4240)]
    [ComImport()]
    public interface __clsCustomSetting
    {
        
        /// <summary>
        /// FieldName arrives only inbound. A handler cannot send a changed name back to the source.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void CustomSettingChanged([In(), MarshalAs(UnmanagedType.BStr)] string FieldName);
    }
    
    /// <summary>
    /// This is a dispatch-only interface with one event, which takes the key of the changed entry
    /// and the field name.
    /// </summary>
    [Guid("5A1A8CC5-08F6-4ECA-BFC8-D509DEEEE09B")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(4240)]
    [ComImport()]
    public interface __clsCustomSettings
    {
        
        /// <summary>
        /// Both arguments are inbound BSTRs, and they match the parameters of
        /// __clsCustomSettings_CustomSettingChangedEventHandler in order.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void CustomSettingChanged([In(), MarshalAs(UnmanagedType.BStr)] string Key, [MarshalAs(UnmanagedType.BStr)] [In] string FieldName);
    }
    
    /// <summary>
    /// This interface has three events, found by DispIds 1 to 3. Sinks for it must keep those
    /// numbers.
    /// </summary>
    [Guid("21C33A05-521A-465F-86B1-A0B7C1AC5E89")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(4240)]
    [ComImport()]
    public interface __clsDocumentTypes
    {
        
        /// <summary>
        /// Cancel is passed in and out, so a sink can set it to true before the read starts.
        /// </summary>
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentTypesReadBefore([In, Out()] ref bool Cancel);
        
        /// <summary>
        /// This event has no arguments. It pairs with DocumentTypesReadBefore around a read.
        /// </summary>
        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentTypesReadCompleted();
        
        /// <summary>
        /// Key and FieldName are inbound only, in the same order as the matching delegate's
        /// parameters.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentTypeChanged([In(), MarshalAs(UnmanagedType.BStr)] string Key, [MarshalAs(UnmanagedType.BStr)] [In] string FieldName);
    }
}
