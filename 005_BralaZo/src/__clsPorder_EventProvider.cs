/*
 * Connects .NET event subscriptions to a COM source object's connection point. Each add method
 * first runs Init if no connection point is held, which looks up the connection point lazily. It
 * then advises a fresh sink helper that holds only the added handler, and keeps that helper with
 * its cookie in a shared list. Each remove method scans that list for the first helper whose slot
 * for the event equals the handler, drops it and unadvises its cookie. When the last helper of any
 * event goes, the connection point is released and both fields are reset to null, so a later add
 * starts over. Every add and remove locks this same instance.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;
using System.Threading;
using System.Runtime.Versioning;
using System.Security;

namespace BralaZo
{
	internal sealed partial class __clsPorder_EventProvider : __clsPorder_Event, IDisposable
	{
		/// <summary>
		/// Source object cast from the constructor's argument; it is kept for the provider's whole
		/// life and queried by Init each time the connection point has to be found again.
		/// </summary>
		private IConnectionPointContainer m_ConnectionPointContainer;

		/// <summary>
		/// One sink helper per added handler, in add order; Init creates it together with
		/// m_ConnectionPoint, and the last removal nulls the two together.
		/// </summary>
		private ArrayList m_aEventSinkHelpers;

		/// <summary>
		/// Connection point returned by Init; it is null before the first add and after the last
		/// removal, and that null test is what makes an add method call Init.
		/// </summary>
		private IConnectionPoint m_ConnectionPoint;

		/// <summary>
		/// Subscribes a handler by giving it its own COM sink: under the provider lock, Init runs
		/// if no connection point is held, then a new helper is advised and listed. Adding the same
		/// handler twice yields two helpers and two cookies.
		/// </summary>
		public void add_NoteAdded(__clsPorder_NoteAddedEventHandler handler)
		{
			// Every add and remove of every event locks this same instance, so two concurrent
			// first adds cannot both run Init and the list is not changed by two of these methods
			// at once.
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				// Advise hands the helper to the connection point and returns the cookie that
				// names this subscription; Unadvise later needs exactly this value. If Advise
				// throws, the helper is never listed, though a connection point found by Init is
				// kept.
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				// Only the NoteAdded slot is set; the helper's other delegate slots stay null,
				// which is how remove methods for other events pass it over.
				sinkHelper.m_NoteAddedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Unsubscribes the first listed helper whose NoteAdded delegate equals the handler; a
		/// handler that was never added, or a null one, matches nothing and the call changes
		/// nothing.
		/// </summary>
		public void remove_NoteAdded(__clsPorder_NoteAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				// Null when nothing was ever added or the last helper was already removed, so a
				// removal then does nothing.
				if (m_aEventSinkHelpers != null)
				{
					// count is read before any removal; the later count > 1 test therefore asks
					// whether other helpers, of any event, were listed besides the one found.
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// The null check skips helpers made for other events; delegate Equals
							// compares type, target and method, so a new delegate built from the
							// same method and target still matches.
							if (sinkHelper.m_NoteAddedDelegate != null && sinkHelper.m_NoteAddedDelegate.Equals(handler))
							{
								// Removing at index while scanning works only because the loop
								// breaks right after, so the indices shifted by RemoveAt are never
								// read.
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								// Example: with three helpers listed, count is 3, so after this
								// removal two remain and the connection point is kept.
								if (count > 1)
								{
									break;
								}
								// Reached only when count was 1, so the list is now empty;
								// releasing the connection point and nulling both fields makes the
								// next add call Init again.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Same subscription scheme for NoteChanged: one newly advised helper per call, with only
		/// its NoteChanged slot set.
		/// </summary>
		public void add_NoteChanged(__clsPorder_NoteChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				// The cookie returned here is stored on the helper before the helper is listed, so
				// a listed helper always carries the cookie its removal will need.
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_NoteChangedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Removes one NoteChanged subscription; a helper created for another event has a null
		/// NoteChanged slot and is passed over even if it wraps the same method.
		/// </summary>
		public void remove_NoteChanged(__clsPorder_NoteChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_NoteChangedDelegate != null && sinkHelper.m_NoteChangedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								// If count was 2, one helper remains after the removal and the
								// loop stops here, leaving the connection point and list in place.
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_NoteRemoveBefore(__clsPorder_NoteRemoveBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				// The null test is on the connection point, not the list; Init sets both, so
				// testing one is enough to know whether a lookup is needed.
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_NoteRemoveBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Scans from index 0 upward, so when the same handler was added twice, the earlier of its
		/// two helpers is the one unadvised.
		/// </summary>
		public void remove_NoteRemoveBefore(__clsPorder_NoteRemoveBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_NoteRemoveBeforeDelegate != null && sinkHelper.m_NoteRemoveBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Release follows the Unadvise of the only remaining cookie, so no
								// cookie from this provider is left advised on the connection
								// point being released.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to NoteRemoved; if Init throws because the source has no matching connection
		/// point, nothing is advised and the exception leaves through the finally block, which
		/// still exits the lock.
		/// </summary>
		public void add_NoteRemoved(__clsPorder_NoteRemovedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_NoteRemovedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Unsubscribes from NoteRemoved; when the handler is not found, index runs from 0 to count
		/// - 1 and the method returns with the list and connection point unchanged.
		/// </summary>
		public void remove_NoteRemoved(__clsPorder_NoteRemovedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_NoteRemovedDelegate != null && sinkHelper.m_NoteRemovedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_EmailLogAdded(__clsPorder_EmailLogAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				// Each helper carries one delegate, so three different handlers for EmailLogAdded
				// mean three helpers and three separate Advise calls.
				sinkHelper.m_EmailLogAddedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_EmailLogAdded(__clsPorder_EmailLogAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// Matching uses the EmailLogAdded slot only; delegate Equals returns
							// false for a delegate of another type even if it wraps the same
							// method.
							if (sinkHelper.m_EmailLogAddedDelegate != null && sinkHelper.m_EmailLogAddedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_XMLConsumed(__clsPorder_XMLConsumedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				// A failing Advise leaves this helper unlisted with its XMLConsumed slot unset, so
				// no remove method can later find it.
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_XMLConsumedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_XMLConsumed(__clsPorder_XMLConsumedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_XMLConsumedDelegate != null && sinkHelper.m_XMLConsumedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Example: add XMLConsumed handler A, then remove A; count is 1,
								// so after Unadvise the connection point is released and both
								// fields become null.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to NewOrderBefore; a null handler is still advised, and its helper keeps a
		/// null slot that no remove call can match.
		/// </summary>
		public void add_NewOrderBefore(__clsPorder_NewOrderBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_NewOrderBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_NewOrderBefore(__clsPorder_NewOrderBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				// This null check also covers the m_ConnectionPoint.Unadvise call below, since the
				// list and the connection point are set and cleared together.
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_NewOrderBeforeDelegate != null && sinkHelper.m_NewOrderBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to NewOrderCompleted; once any event has a helper listed, later adds for any
		/// event reuse the same connection point without calling Init.
		/// </summary>
		public void add_NewOrderCompleted(__clsPorder_NewOrderCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_NewOrderCompletedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_NewOrderCompleted(__clsPorder_NewOrderCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					// Example: helpers listed as SaveBefore, NewOrderCompleted, ReadBefore;
					// removing the NewOrderCompleted handler finds it at index 1 with count 3,
					// removes it and keeps the connection point for the other two.
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_NewOrderCompletedDelegate != null && sinkHelper.m_NewOrderCompletedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to ValidateJournal; the list grows by exactly one entry per call that gets
		/// past Advise.
		/// </summary>
		public void add_ValidateJournal(__clsPorder_ValidateJournalEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_ValidateJournalDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_ValidateJournal(__clsPorder_ValidateJournalEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// A helper whose ValidateJournal slot is null was made for another
							// event, and the && keeps Equals from being called on that null slot.
							if (sinkHelper.m_ValidateJournalDelegate != null && sinkHelper.m_ValidateJournalDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderChanged; the cookie and helper are kept so that
		/// remove_PurchaseOrderChanged can undo exactly this Advise.
		/// </summary>
		public void add_PurchaseOrderChanged(__clsPorder_PurchaseOrderChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderChangedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderChanged(__clsPorder_PurchaseOrderChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_PurchaseOrderChangedDelegate != null && sinkHelper.m_PurchaseOrderChangedDelegate.Equals(handler))
							{
								// RemoveAt shifts later helpers down by one; the break that
								// follows keeps the scan from stepping over the shifted entry.
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SearchSOHValidateSQL; this slot is distinct from the
		/// SearchSOHValidateSQLWH slot, so handlers for the two events are tracked apart.
		/// </summary>
		public void add_SearchSOHValidateSQL(__clsPorder_SearchSOHValidateSQLEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SearchSOHValidateSQLDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Unsubscribes one SearchSOHValidateSQL handler; a helper added under
		/// SearchSOHValidateSQLWH is not touched, since that slot is checked only by its own remove
		/// method.
		/// </summary>
		public void remove_SearchSOHValidateSQL(__clsPorder_SearchSOHValidateSQLEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_SearchSOHValidateSQLDelegate != null && sinkHelper.m_SearchSOHValidateSQLDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SearchSOHValidateQty; the lock is released in finally whether Init, Advise
		/// or the list add throws.
		/// </summary>
		public void add_SearchSOHValidateQty(__clsPorder_SearchSOHValidateQtyEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SearchSOHValidateQtyDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_SearchSOHValidateQty(__clsPorder_SearchSOHValidateQtyEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_SearchSOHValidateQtyDelegate != null && sinkHelper.m_SearchSOHValidateQtyDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Example: after adding handlers for SearchSOHValidateQty and
								// ReadBefore, removing both in either order releases the
								// connection point only on the second removal, when count is 1.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderLineAddBefore; if a last removal nulled the fields, Init here
		/// creates a new empty list and looks the connection point up again.
		/// </summary>
		public void add_PurchaseOrderLineAddBefore(__clsPorder_PurchaseOrderLineAddBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderLineAddBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderLineAddBefore(__clsPorder_PurchaseOrderLineAddBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// Equality is checked on the delegate, not on the helper, so the
							// caller must pass a delegate equal to the one it added.
							if (sinkHelper.m_PurchaseOrderLineAddBeforeDelegate != null && sinkHelper.m_PurchaseOrderLineAddBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderLineChanged; the new helper is appended after every earlier
		/// subscription of any event.
		/// </summary>
		public void add_PurchaseOrderLineChanged(__clsPorder_PurchaseOrderLineChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderLineChangedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderLineChanged(__clsPorder_PurchaseOrderLineChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_PurchaseOrderLineChangedDelegate != null && sinkHelper.m_PurchaseOrderLineChangedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								// Unadvise uses the cookie saved by the add call, so the
								// connection point drops exactly this helper's subscription.
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderLineRemoved; nothing checks whether the handler is already
		/// listed, so duplicates are allowed and each needs its own removal.
		/// </summary>
		public void add_PurchaseOrderLineRemoved(__clsPorder_PurchaseOrderLineRemovedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderLineRemovedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderLineRemoved(__clsPorder_PurchaseOrderLineRemovedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_PurchaseOrderLineRemovedDelegate != null && sinkHelper.m_PurchaseOrderLineRemovedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Example: a single PurchaseOrderLineRemoved subscription removed
								// once gives count 1 and runs this release path; a second remove
								// call then sees a null list and returns.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderLineAdded, one helper and one cookie per call.
		/// </summary>
		public void add_PurchaseOrderLineAdded(__clsPorder_PurchaseOrderLineAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderLineAddedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderLineAdded(__clsPorder_PurchaseOrderLineAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				// Can be called before any add: the list is null then, and the method does
				// nothing.
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_PurchaseOrderLineAddedDelegate != null && sinkHelper.m_PurchaseOrderLineAddedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderInventoryAlreadyOnOrder; all adds share the one connection
		/// point from Init, so every event's helpers are advised on the same interface.
		/// </summary>
		public void add_PurchaseOrderInventoryAlreadyOnOrder(__clsPorder_PurchaseOrderInventoryAlreadyOnOrderEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderInventoryAlreadyOnOrderDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderInventoryAlreadyOnOrder(__clsPorder_PurchaseOrderInventoryAlreadyOnOrderEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_PurchaseOrderInventoryAlreadyOnOrderDelegate != null && sinkHelper.m_PurchaseOrderInventoryAlreadyOnOrderDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// ReleaseComObject drops this provider's reference to the
								// connection point's wrapper; m_ConnectionPointContainer is not
								// released and stays usable for the next Init.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SearchSOHValidateSQLWH; only this slot on the new helper is filled.
		/// </summary>
		public void add_SearchSOHValidateSQLWH(__clsPorder_SearchSOHValidateSQLWHEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SearchSOHValidateSQLWHDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_SearchSOHValidateSQLWH(__clsPorder_SearchSOHValidateSQLWHEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// Example: with handler H added twice for SearchSOHValidateSQLWH, two
							// helpers are listed; one remove call unadvises the one at the lower
							// index and leaves the other advised.
							if (sinkHelper.m_SearchSOHValidateSQLWHDelegate != null && sinkHelper.m_SearchSOHValidateSQLWHDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SearchSOHValidateQtyWH; the helper is listed only after Advise and the
		/// cookie assignment both succeed.
		/// </summary>
		public void add_SearchSOHValidateQtyWH(__clsPorder_SearchSOHValidateQtyWHEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SearchSOHValidateQtyWHDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_SearchSOHValidateQtyWH(__clsPorder_SearchSOHValidateQtyWHEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					// The scan relies on the count read here; the list does not change during it
					// because the lock is held and a removal is followed at once by break.
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_SearchSOHValidateQtyWHDelegate != null && sinkHelper.m_SearchSOHValidateQtyWHDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to CommitRequested, lazily creating the connection point when it is the first
		/// subscription.
		/// </summary>
		public void add_CommitRequested(__clsPorder_CommitRequestedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_CommitRequestedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_CommitRequested(__clsPorder_CommitRequestedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_CommitRequestedDelegate != null && sinkHelper.m_CommitRequestedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Runs only when this CommitRequested helper was the last helper
								// overall; with helpers for other events still listed, the break
								// above is taken instead.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to CloseOrderRequested; the provider lock is held across the COM Advise call.
		/// </summary>
		public void add_CloseOrderRequested(__clsPorder_CloseOrderRequestedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_CloseOrderRequestedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_CloseOrderRequested(__clsPorder_CloseOrderRequestedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// Helpers advised for UncloseOrderRequested have a null
							// CloseOrderRequested slot, so these two similarly named events cannot
							// remove each other's handlers.
							if (sinkHelper.m_CloseOrderRequestedDelegate != null && sinkHelper.m_CloseOrderRequestedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to UncloseOrderRequested by the same one-helper-per-handler scheme.
		/// </summary>
		public void add_UncloseOrderRequested(__clsPorder_UncloseOrderRequestedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_UncloseOrderRequestedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Unsubscribes UncloseOrderRequested; a handler that was never added leaves the list
		/// untouched, and no Unadvise is made.
		/// </summary>
		public void remove_UncloseOrderRequested(__clsPorder_UncloseOrderRequestedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_UncloseOrderRequestedDelegate != null && sinkHelper.m_UncloseOrderRequestedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to ReadBefore; the first add of any event on a new provider is where the
		/// connection point gets looked up.
		/// </summary>
		public void add_ReadBefore(__clsPorder_ReadBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_ReadBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_ReadBefore(__clsPorder_ReadBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_ReadBeforeDelegate != null && sinkHelper.m_ReadBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								// Example: count 4 before removal means three helpers remain, so
								// the method stops here without releasing anything.
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to ReadCompleted with its own helper and cookie.
		/// </summary>
		public void add_ReadCompleted(__clsPorder_ReadCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_ReadCompletedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_ReadCompleted(__clsPorder_ReadCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_ReadCompletedDelegate != null && sinkHelper.m_ReadCompletedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// After this path the provider is back in its starting state, with
								// no connection point and no list, and can be subscribed again.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SaveBefore; each call leaves a new cookie in m_dwCookie that
		/// remove_SaveBefore passes back to Unadvise.
		/// </summary>
		public void add_SaveBefore(__clsPorder_SaveBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SaveBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_SaveBefore(__clsPorder_SaveBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// Only SaveBefore helpers are candidates; SaveFinalBefore and
							// SaveCompleted have their own slots and remove methods.
							if (sinkHelper.m_SaveBeforeDelegate != null && sinkHelper.m_SaveBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SaveFinalBefore.
		/// </summary>
		public void add_SaveFinalBefore(__clsPorder_SaveFinalBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SaveFinalBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_SaveFinalBefore(__clsPorder_SaveFinalBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_SaveFinalBeforeDelegate != null && sinkHelper.m_SaveFinalBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								// If Unadvise throws, the helper has already been taken out of the
								// list, and the exception leaves the method after the lock is
								// exited.
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to SaveCompleted; a failing Advise reaches the caller as an exception after
		/// the lock is released.
		/// </summary>
		public void add_SaveCompleted(__clsPorder_SaveCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_SaveCompletedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_SaveCompleted(__clsPorder_SaveCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_SaveCompletedDelegate != null && sinkHelper.m_SaveCompletedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Example: add SaveCompleted handler A and SaveBefore handler B,
								// remove B, then remove A; the second call sees count 1 and
								// releases the connection point.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to WhouseTransferCommitBefore.
		/// </summary>
		public void add_WhouseTransferCommitBefore(__clsPorder_WhouseTransferCommitBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_WhouseTransferCommitBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_WhouseTransferCommitBefore(__clsPorder_WhouseTransferCommitBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// A match needs both a non-null WhouseTransferCommitBefore slot and
							// delegate equality with the argument.
							if (sinkHelper.m_WhouseTransferCommitBeforeDelegate != null && sinkHelper.m_WhouseTransferCommitBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void add_TodoFilterChanged(__clsPorder_TodoFilterChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_TodoFilterChangedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_TodoFilterChanged(__clsPorder_TodoFilterChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					// With an empty list, 0 < count fails and the do-while body, which would
					// otherwise read index 0, is skipped.
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_TodoFilterChangedDelegate != null && sinkHelper.m_TodoFilterChangedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderCopyBefore.
		/// </summary>
		public void add_PurchaseOrderCopyBefore(__clsPorder_PurchaseOrderCopyBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderCopyBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderCopyBefore(__clsPorder_PurchaseOrderCopyBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// PurchaseOrderCopyCompleted helpers are left alone here, since their
							// PurchaseOrderCopyBefore slot is null.
							if (sinkHelper.m_PurchaseOrderCopyBeforeDelegate != null && sinkHelper.m_PurchaseOrderCopyBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to PurchaseOrderCopyCompleted; Init and the list add run under the lock
		/// because they write the fields that the remove methods read.
		/// </summary>
		public void add_PurchaseOrderCopyCompleted(__clsPorder_PurchaseOrderCopyCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_PurchaseOrderCopyCompletedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_PurchaseOrderCopyCompleted(__clsPorder_PurchaseOrderCopyCompletedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_PurchaseOrderCopyCompletedDelegate != null && sinkHelper.m_PurchaseOrderCopyCompletedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// Reached when this helper was the only listed entry; the wrapper
								// is released first, and the field is then nulled so the released
								// object is no longer reachable from the provider.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to CustomSettingChanged.
		/// </summary>
		public void add_CustomSettingChanged(__clsPorder_CustomSettingChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_CustomSettingChangedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_CustomSettingChanged(__clsPorder_CustomSettingChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_CustomSettingChangedDelegate != null && sinkHelper.m_CustomSettingChangedDelegate.Equals(handler))
							{
								// The helper leaves the list before its cookie is unadvised; both
								// steps happen under the lock.
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to DocumentAddBefore; its helper is separate from any DocumentAdded helper
		/// even when both wrap the same method.
		/// </summary>
		public void add_DocumentAddBefore(__clsPorder_DocumentAddBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_DocumentAddBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_DocumentAddBefore(__clsPorder_DocumentAddBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// Example: with only DocumentAddBefore handler A listed, removing A
							// gives count 1, so the connection point is released and the list
							// becomes null.
							if (sinkHelper.m_DocumentAddBeforeDelegate != null && sinkHelper.m_DocumentAddBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to DocumentAdded; the handler is stored after Advise, still inside the lock.
		/// </summary>
		public void add_DocumentAdded(__clsPorder_DocumentAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_DocumentAddedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_DocumentAdded(__clsPorder_DocumentAddedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_DocumentAddedDelegate != null && sinkHelper.m_DocumentAddedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								// The cookie passed here came from the Advise in add_DocumentAdded
								// for this same helper.
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to DocumentChanged.
		/// </summary>
		public void add_DocumentChanged(__clsPorder_DocumentChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_DocumentChangedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_DocumentChanged(__clsPorder_DocumentChangedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				// A null list means no subscription of any event is active, so a DocumentChanged
				// removal has nothing to find.
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_DocumentChangedDelegate != null && sinkHelper.m_DocumentChangedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to DocumentRemoveBefore; Init runs here only if no helper of any event is
		/// currently listed.
		/// </summary>
		public void add_DocumentRemoveBefore(__clsPorder_DocumentRemoveBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_DocumentRemoveBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_DocumentRemoveBefore(__clsPorder_DocumentRemoveBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							// The first helper whose DocumentRemoveBefore slot equals the handler
							// is taken; later equal ones stay advised.
							if (sinkHelper.m_DocumentRemoveBeforeDelegate != null && sinkHelper.m_DocumentRemoveBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to DocumentRemoved.
		/// </summary>
		public void add_DocumentRemoved(__clsPorder_DocumentRemovedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_DocumentRemovedDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_DocumentRemoved(__clsPorder_DocumentRemovedEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_DocumentRemovedDelegate != null && sinkHelper.m_DocumentRemovedDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								// With count 2 before removal, one other helper remains, so the
								// break keeps the connection point and list.
								if (count > 1)
								{
									break;
								}
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Subscribes to NoteAddBefore; like every add here it returns nothing, so the caller never
		/// sees the cookie.
		/// </summary>
		public void add_NoteAddBefore(__clsPorder_NoteAddBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				__clsPorder_SinkHelper sinkHelper = new __clsPorder_SinkHelper();
				int cookie;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_NoteAddBeforeDelegate = handler;
				m_aEventSinkHelpers.Add(sinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		public void remove_NoteAddBefore(__clsPorder_NoteAddBeforeEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_aEventSinkHelpers != null)
				{
					int count = m_aEventSinkHelpers.Count;
					int index = 0;
					if (0 < count)
					{
						do
						{
							__clsPorder_SinkHelper sinkHelper = (__clsPorder_SinkHelper)m_aEventSinkHelpers[index];
							if (sinkHelper.m_NoteAddBeforeDelegate != null && sinkHelper.m_NoteAddBeforeDelegate.Equals(handler))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
								if (count > 1)
								{
									break;
								}
								// The last helper is gone: the connection point is released and
								// both fields are reset, matching the state before the first add.
								Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index++;
						}
						while (index < count);
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}

		/// <summary>
		/// Keeps the source object as a connection point container; the cast throws
		/// InvalidCastException if rcw does not implement IConnectionPointContainer, and no
		/// connection point is looked up until the first add.
		/// </summary>
		public __clsPorder_EventProvider(object rcw)
		{
			m_ConnectionPointContainer = (IConnectionPointContainer)rcw;
		}

		/// <summary>
		/// Called only from the add methods, under the lock and when m_ConnectionPoint is null; it
		/// looks up the connection point for one fixed interface ID and starts a fresh, empty
		/// helper list.
		/// </summary>
		private void Init()
		{
			IConnectionPoint ppCP = null;
			// These 16 bytes form the IID of the outgoing interface whose connection point is
			// wanted; every event in this class is advised through that one connection point.
			Guid riid = new Guid(new byte[16]
			{
				243,
				117,
				7,
				234,
				176,
				2,
				181,
				75,
				180,
				211,
				42,
				129,
				70,
				180,
				46,
				239
			});
			// If FindConnectionPoint returns a failure HRESULT, interop raises it as an exception,
			// both fields stay null, and the add that called Init throws.
			m_ConnectionPointContainer.FindConnectionPoint(ref riid, out ppCP);
			m_ConnectionPoint = (IConnectionPoint)ppCP;
			// The list is created only here, after the lookup succeeded, so a failed lookup never
			// leaves a list without a connection point.
			m_aEventSinkHelpers = new ArrayList();
		}

		/// <summary>
		/// Runs the type's Finalize logic directly, then calls GC.SuppressFinalize so the garbage
		/// collector does not run the finalizer again for this instance.
		/// </summary>
		public void Dispose()
		{
			Finalize();
			GC.SuppressFinalize(this);
		}
	}
}
