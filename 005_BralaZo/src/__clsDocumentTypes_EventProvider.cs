/*
 * Connects .NET delegates to three events of a COM object: DocumentTypesReadBefore,
 * DocumentTypesReadCompleted and DocumentTypeChanged. All three share one connection point and one
 * list of sink helpers. Each add advises a new helper with only that event's delegate set. Each
 * remove searches only helpers whose field for that event is set. The connection point is created
 * by Init on the first add of any event. It is released only when the shared list empties,
 * whichever event's remove causes that. Every accessor locks on this instance.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Diagnostics.CodeAnalysis;
using System.Collections;

namespace BralaZo
{
    internal sealed partial class __clsDocumentTypes_EventProvider : __clsDocumentTypes_Event, IDisposable
    {
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Shared by all three events. It holds helpers for different events side by side, and each
        /// helper has only one delegate field set. It is null before Init and after the last helper
        /// of any kind is removed.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// A single connection point serves all three events, so every helper is advised on the
        /// same object.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;

        private void Init()
        {
            IConnectionPoint tmp_ConnectionPoint = null;
Guid tmp_Guid;
			// Interface identifier given to FindConnectionPoint to select the connection point for
			// this event interface.
			tmp_Guid = new System.Guid((new byte[]{5, 58, 195, 33, 26, 82, 95, 70, 134, 177, 160, 183, 193, 172, 94, 137}));

			m_ConnectionPointContainer.FindConnectionPoint(ref tmp_Guid, out tmp_ConnectionPoint);
			m_ConnectionPoint = tmp_ConnectionPoint;

            // Created together with the connection point; the two fields are null or non-null at
            // the same time.
            m_aEventSinkHelpers = new ArrayList();


        }

        public void add_DocumentTypesReadBefore(BralaZo.__clsDocumentTypes_DocumentTypesReadBeforeEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

            try
            {
                // Any of the three add methods may be the first call, so each one checks for a
                // missing connection point and runs Init itself.
                if (m_ConnectionPoint == null)
                {
                    Init();
                }

                
                BralaZo.__clsDocumentTypes_SinkHelper tmp_SinkHelper = new BralaZo.__clsDocumentTypes_SinkHelper();
int tmp_Cookie = 0;

                // The helper is advised before its delegate is stored. Any callback in that gap
                // finds the field null and returns. The cookie is saved for Unadvise.
                m_ConnectionPoint.Advise(tmp_SinkHelper, out tmp_Cookie);
                tmp_SinkHelper.m_dwCookie = tmp_Cookie;
                // Only this field is filled, so this helper forwards DocumentTypesReadBefore and
                // ignores the other two callbacks.
                tmp_SinkHelper.m_DocumentTypesReadBeforeDelegate = handler;
                m_aEventSinkHelpers.Add(tmp_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_DocumentTypesReadBefore(BralaZo.__clsDocumentTypes_DocumentTypesReadBeforeEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

                try
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        // Counts helpers of all three events, not just DocumentTypesReadBefore
                        // ones. For example, with one read-before helper and two changed helpers,
                        // Count is 3, and removing the read-before helper keeps the connection
                        // point.
                        int tmp_Count = m_aEventSinkHelpers.Count;
int tmp_Ctr = 0;
if (tmp_Count > tmp_Ctr)
{
do
{
                            BralaZo.__clsDocumentTypes_SinkHelper s = (BralaZo.__clsDocumentTypes_SinkHelper) (m_aEventSinkHelpers[tmp_Ctr]);
                            // Helpers added for the other two events have this field null and are
                            // skipped.
                            if (s.m_DocumentTypesReadBeforeDelegate != null)
                            {
                                // Only the first helper with an equal delegate is removed. A
                                // handler added twice needs two removes, and an unknown handler
                                // changes nothing.
                                if (Equals(s.m_DocumentTypesReadBeforeDelegate, handler))
                                {
                                    m_aEventSinkHelpers.RemoveAt(tmp_Ctr);
                                    m_ConnectionPoint.Unadvise(s.m_dwCookie);
                                    // The list held only this helper, so no event has subscribers
                                    // left. The connection point is released and both fields
                                    // cleared, ready for a fresh Init.
                                    if (tmp_Count <= 1)
                                    {
                                        Marshal.ReleaseComObject(m_ConnectionPoint);
                                        m_ConnectionPoint = null;
                                        m_aEventSinkHelpers = null;
                                    }
                                    break;
                                }
                            }
tmp_Ctr = tmp_Ctr + 1;
                } while(tmp_Count > tmp_Ctr);
}
                    }
                }
                finally
                {
                    System.Threading.Monitor.Exit(this);
                }
        }

        public void add_DocumentTypesReadCompleted(BralaZo.__clsDocumentTypes_DocumentTypesReadCompletedEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

            try
            {
                if (m_ConnectionPoint == null)
                {
                    // Init is shared, so it is skipped here if another event already set up the
                    // connection point.
                    Init();
                }

                
                BralaZo.__clsDocumentTypes_SinkHelper tmp_SinkHelper = new BralaZo.__clsDocumentTypes_SinkHelper();
int tmp_Cookie = 0;

                m_ConnectionPoint.Advise(tmp_SinkHelper, out tmp_Cookie);
                tmp_SinkHelper.m_dwCookie = tmp_Cookie;
                // This helper carries only the completed delegate, so the other two callbacks on
                // it see null and do nothing.
                tmp_SinkHelper.m_DocumentTypesReadCompletedDelegate = handler;
                m_aEventSinkHelpers.Add(tmp_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_DocumentTypesReadCompleted(BralaZo.__clsDocumentTypes_DocumentTypesReadCompletedEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

                try
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        // The shared count spans all three events. The connection point is
                        // released only when this removal empties the whole list.
                        int tmp_Count = m_aEventSinkHelpers.Count;
int tmp_Ctr = 0;
if (tmp_Count > tmp_Ctr)
{
do
{
                            BralaZo.__clsDocumentTypes_SinkHelper s = (BralaZo.__clsDocumentTypes_SinkHelper) (m_aEventSinkHelpers[tmp_Ctr]);
                            // Skips helpers that were added for DocumentTypesReadBefore or
                            // DocumentTypeChanged.
                            if (s.m_DocumentTypesReadCompletedDelegate != null)
                            {
                                if (Equals(s.m_DocumentTypesReadCompletedDelegate, handler))
                                {
                                    m_aEventSinkHelpers.RemoveAt(tmp_Ctr);
                                    m_ConnectionPoint.Unadvise(s.m_dwCookie);
                                    if (tmp_Count <= 1)
                                    {
                                        // Releasing here also affects the other two events, but
                                        // only when none of their helpers remain in the list.
                                        Marshal.ReleaseComObject(m_ConnectionPoint);
                                        m_ConnectionPoint = null;
                                        m_aEventSinkHelpers = null;
                                    }
                                    break;
                                }
                            }
tmp_Ctr = tmp_Ctr + 1;
                } while(tmp_Count > tmp_Ctr);
}
                    }
                }
                finally
                {
                    System.Threading.Monitor.Exit(this);
                }
        }

        public void add_DocumentTypeChanged(BralaZo.__clsDocumentTypes_DocumentTypeChangedEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

            try
            {
                if (m_ConnectionPoint == null)
                {
                    Init();
                }

                
                BralaZo.__clsDocumentTypes_SinkHelper tmp_SinkHelper = new BralaZo.__clsDocumentTypes_SinkHelper();
int tmp_Cookie = 0;

                // As in the other add methods, the cookie is recorded so the matching remove can
                // unadvise exactly this helper.
                m_ConnectionPoint.Advise(tmp_SinkHelper, out tmp_Cookie);
                tmp_SinkHelper.m_dwCookie = tmp_Cookie;
                tmp_SinkHelper.m_DocumentTypeChangedDelegate = handler;
                m_aEventSinkHelpers.Add(tmp_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_DocumentTypeChanged(BralaZo.__clsDocumentTypes_DocumentTypeChangedEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

                try
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        // Taken before removal; 1 means this is the last helper of any event.
                        int tmp_Count = m_aEventSinkHelpers.Count;
int tmp_Ctr = 0;
if (tmp_Count > tmp_Ctr)
{
do
{
                            BralaZo.__clsDocumentTypes_SinkHelper s = (BralaZo.__clsDocumentTypes_SinkHelper) (m_aEventSinkHelpers[tmp_Ctr]);
                            if (s.m_DocumentTypeChangedDelegate != null)
                            {
                                // Matches on delegate equality and stops at the first hit, so each
                                // call removes at most one subscription.
                                if (Equals(s.m_DocumentTypeChangedDelegate, handler))
                                {
                                    m_aEventSinkHelpers.RemoveAt(tmp_Ctr);
                                    m_ConnectionPoint.Unadvise(s.m_dwCookie);
                                    if (tmp_Count <= 1)
                                    {
                                        // Last helper of any kind removed. Clearing both fields
                                        // makes the next add of any event run Init again.
                                        Marshal.ReleaseComObject(m_ConnectionPoint);
                                        m_ConnectionPoint = null;
                                        m_aEventSinkHelpers = null;
                                    }
                                    break;
                                }
                            }
tmp_Ctr = tmp_Ctr + 1;
                } while(tmp_Count > tmp_Ctr);
}
                    }
                }
                finally
                {
                    System.Threading.Monitor.Exit(this);
                }
        }

        public __clsDocumentTypes_EventProvider(object RCWObject)
        {
            m_ConnectionPointContainer = (IConnectionPointContainer) (RCWObject);
        }

        public void Dispose()
        {
            // Runs Finalize for cleanup and then suppresses the finalizer so it is not run again.
            Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
}
