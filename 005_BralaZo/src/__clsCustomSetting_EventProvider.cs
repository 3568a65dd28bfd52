/*
 * Connects .NET delegates to the CustomSettingChanged event of a COM object through its connection
 * point. The constructor keeps the wrapped object as a connection-point container. The first add
 * looks up the connection point; each add then registers a new sink helper with Advise and keeps
 * it, with its cookie, in a list. Remove unadvises the first helper holding an equal delegate, and
 * when that helper was the only one it releases the connection point, so the next add starts again
 * from Init. Both accessors lock on this instance.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Diagnostics.CodeAnalysis;
using System.Collections;

namespace BralaZo
{
    internal sealed partial class __clsCustomSetting_EventProvider : __clsCustomSetting_Event, IDisposable
    {
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one sink helper per add call, in the order they were added. It is null until Init
        /// runs and is set back to null when the last helper is removed.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;

        private void Init()
        {
            IConnectionPoint tmp_ConnectionPoint = null;
Guid tmp_Guid;
			// Interface identifier handed to FindConnectionPoint to choose which of the
			// container's connection points to use.
			tmp_Guid = new System.Guid((new byte[]{37, 143, 79, 134, 164, 163, 159, 76, 156, 43, 129, 171, 5, 147, 3, 208}));

			m_ConnectionPointContainer.FindConnectionPoint(ref tmp_Guid, out tmp_ConnectionPoint);
			m_ConnectionPoint = tmp_ConnectionPoint;

            // The list is created together with the connection point, so the two are null or
            // non-null at the same time.
            m_aEventSinkHelpers = new ArrayList();


        }

        public void add_CustomSettingChanged(BralaZo.__clsCustomSetting_CustomSettingChangedEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

            try
            {
                // Null both before the first add and after the last remove, so a subscription made
                // after a full unsubscribe runs Init again.
                if (m_ConnectionPoint == null)
                {
                    Init();
                }

                
                BralaZo.__clsCustomSetting_SinkHelper tmp_SinkHelper = new BralaZo.__clsCustomSetting_SinkHelper();
int tmp_Cookie = 0;

                // Advise returns the cookie that names this subscription, and remove later passes
                // it to Unadvise. The delegate is stored only after Advise, so an event that
                // arrives in between reaches a helper whose null check ignores it.
                m_ConnectionPoint.Advise(tmp_SinkHelper, out tmp_Cookie);
                tmp_SinkHelper.m_dwCookie = tmp_Cookie;
                tmp_SinkHelper.m_CustomSettingChangedDelegate = handler;
                m_aEventSinkHelpers.Add(tmp_SinkHelper);
            }
            finally
            {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_CustomSettingChanged(BralaZo.__clsCustomSetting_CustomSettingChangedEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);

                try
                {
                    if (m_aEventSinkHelpers != null)
                    {
                        // Count is read before anything is removed; a value of 1 at the match
                        // means the list becomes empty.
                        int tmp_Count = m_aEventSinkHelpers.Count;
int tmp_Ctr = 0;
if (tmp_Count > tmp_Ctr)
{
do
{
                            BralaZo.__clsCustomSetting_SinkHelper s = (BralaZo.__clsCustomSetting_SinkHelper) (m_aEventSinkHelpers[tmp_Ctr]);
                            if (s.m_CustomSettingChangedDelegate != null)
                            {
                                // Only the first helper with an equal delegate is removed, so a
                                // handler added twice needs two removes. A handler that was never
                                // added changes nothing.
                                if (Equals(s.m_CustomSettingChangedDelegate, handler))
                                {
                                    m_aEventSinkHelpers.RemoveAt(tmp_Ctr);
                                    m_ConnectionPoint.Unadvise(s.m_dwCookie);
                                    if (tmp_Count <= 1)
                                    {
                                        // The last subscriber is gone. Releasing the connection
                                        // point and dropping the list puts the provider back in
                                        // its state before Init.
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

        public __clsCustomSetting_EventProvider(object RCWObject)
        {
            m_ConnectionPointContainer = (IConnectionPointContainer) (RCWObject);
        }

        public void Dispose()
        {
            // Runs the Finalize cleanup directly, then tells the garbage collector not to call the
            // finalizer again for this object.
            Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
}
