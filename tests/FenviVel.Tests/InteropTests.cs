using System;
using System.Runtime.InteropServices.ComTypes;
using Xunit;
using ZenroDex;

namespace FenviVel.Tests
{
    public class InteropTests
    {
        // Stands in for the COM object's connection point: records what the event provider asks for and advises.
        private sealed class ConnectionPoint : IConnectionPointContainer, IConnectionPoint
        {
            public Guid Iid;
            public object Sink;
            public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) { Iid = riid; ppCP = this; }
            public void Advise(object pUnkSink, out int pdwCookie) { Sink = pUnkSink; pdwCookie = 7; }
            public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }
            public void GetConnectionInterface(out Guid pIID) { throw new NotSupportedException(); }
            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { throw new NotSupportedException(); }
            public void Unadvise(int dwCookie) { }
            public void EnumConnections(out IEnumConnections ppEnum) { throw new NotSupportedException(); }
        }

        [Fact]
        public void ImportQueueEventReachesTheHandlerThroughTheSourceInterface()
        {
            ConnectionPoint source = new ConnectionPoint();
            __clsImportQueueItems_Event events = (__clsImportQueueItems_Event)Activator.CreateInstance(
                typeof(__clsImportQueueItems_Event).Assembly.GetType("ZenroDex.__clsImportQueueItems_EventProvider"), source);
            string key = null;
            events.ImportQueueItemProcessCompleted += (string message, string k, ref bool cancel) => { key = k; cancel = true; };

            Assert.Equal(typeof(__clsImportQueueItems).GUID, source.Iid);
            bool rtnCancel = false;
            ((__clsImportQueueItems)source.Sink).ImportQueueItemProcessCompleted("failed", "Q1", ref rtnCancel);
            Assert.Equal("Q1", key);
            Assert.True(rtnCancel);
        }
    }
}
