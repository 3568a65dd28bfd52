namespace ZenroDex
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface of clsImportQueueItemClass: the default interface _clsImportQueueItem
    /// together with the events of __clsImportQueueItem.
    /// </summary>
    [ComImport, Guid("CB25DAFA-6289-443A-83AE-BEA91A1243CD"), CoClass(typeof(clsImportQueueItemClass))]
    public interface clsImportQueueItem : _clsImportQueueItem, __clsImportQueueItem_Event
    {
    }

    [ComImport, Guid("ECE459EE-BD5F-4956-A226-1E9E7896E526"), CoClass(typeof(clsImportQueueItemsClass))]
    public interface clsImportQueueItems : _clsImportQueueItems, __clsImportQueueItems_Event
    {
    }

    /// <summary>
    /// The managed event interface of __clsImportQueueItem; __clsImportQueueItem_EventProvider
    /// connects each handler to the component through a sink helper.
    /// </summary>
    [ComEventInterface(typeof(__clsImportQueueItem), typeof(__clsImportQueueItem_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsImportQueueItem_Event
    {
        event __clsImportQueueItem_ImportQueueItemSaveCompletedEventHandler ImportQueueItemSaveCompleted;
        event __clsImportQueueItem_ImportQueueItemProcessCompletedEventHandler ImportQueueItemProcessCompleted;
    }

    [ComEventInterface(typeof(__clsImportQueueItems), typeof(__clsImportQueueItems_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsImportQueueItems_Event
    {
        event __clsImportQueueItems_ImportQueueItemProcessCompletedEventHandler ImportQueueItemProcessCompleted;
        event __clsImportQueueItems_ImportQueueItemsReadCompletedEventHandler ImportQueueItemsReadCompleted;
        event __clsImportQueueItems_ImportQueueItemsReadBeforeEventHandler ImportQueueItemsReadBefore;
        event __clsImportQueueItems_ImportQueueItemsSaveCompletedEventHandler ImportQueueItemsSaveCompleted;
    }

#pragma warning disable CS0465 // plain methods that Dispose calls by name, not destructors
    internal sealed partial class __clsImportQueueItem_EventProvider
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
                foreach (__clsImportQueueItem_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsImportQueueItems_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsImportQueueItems_SinkHelper helper in this.m_aEventSinkHelpers)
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
