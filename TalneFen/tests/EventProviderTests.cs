/*
 * Drives the event providers against an in-process connection point container. Each test wraps the
 * container in a provider and subscribes handlers through the provider's event interface. It then
 * raises events on the container and compares the strings the handlers appended to received, so
 * the order and count of entries show which sinks were still advised.
 */
namespace TalneFen.Tests
{
    using System;
    using System.Collections.Generic;
    using OpcServer;
    using Xunit;

    public class EventProviderTests
    {
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so every test starts with its
        /// own container and an empty record.
        /// </summary>
        private readonly OpcConnectionPoints server = new OpcConnectionPoints();
        private readonly List<string> received = new List<string>();

        private void Raise()
        {
            // Sends transaction 7 with handles 11 and 12 and values 1.5 and "on". Handler turns
            // this into "name:7:2:11,12:1.5,on", where 2 is numItems taken from the handle count.
            // Qualities and time stamps are not recorded.
            server.RaiseDataChange(7, new[] { 11, 12 }, new object[] { 1.5, "on" }, new short[] { 192, 192 }, new[] { DateTime.Now, DateTime.Now });
        }

        private DIOPCGroupEvent_DataChangeEventHandler Handler(string name)
        {
            // The casts to int[] and object[] hold because the container passes its own arrays
            // through the ref Array parameters.
            return (int transactionId, int numItems, ref Array handles, ref Array values, ref Array qualities, ref Array stamps) =>
                received.Add(name + ":" + transactionId + ":" + numItems + ":" + string.Join(",", (int[])handles) + ":" + string.Join(",", (object[])values));
        }

        [Fact]
        public void DataChangeReachesTheHandlerThroughTheConnectionPoint()
        {
            DIOPCGroupEvent_Event group = new DIOPCGroupEvent_EventProvider(server);
            group.DataChange += Handler("a");
            Raise();
            Assert.Equal(new[] { "a:7:2:11,12:1.5,on" }, received);
        }

        [Fact]
        public void HandlersOfDifferentKindsShareOneConnectionPoint()
        {
            DIOPCGroupEvent_Event group = new DIOPCGroupEvent_EventProvider(server);
            DIOPCGroupEvent_AsyncCancelCompleteEventHandler cancel = id => received.Add("cancel" + id);
            group.DataChange += Handler("a");
            group.AsyncCancelComplete += cancel;
            // Each add advises its own sink on the group's single connection point, so two
            // handlers of different kinds give two sinks.
            Assert.Equal(2, server.Sinks<DIOPCGroupEvent>().Count);
            // The helper count is 2 before this removal, so the connection point stays open and
            // the data-change sink keeps receiving.
            group.AsyncCancelComplete -= cancel;
            Raise();
            Assert.Equal(new[] { "a:7:2:11,12:1.5,on" }, received);
        }

        [Fact]
        public void RemovingOneOfTwoHandlersLeavesTheOtherReceiving()
        {
            DIOPCGroupEvent_Event group = new DIOPCGroupEvent_EventProvider(server);
            DIOPCGroupEvent_DataChangeEventHandler first = Handler("a");
            group.DataChange += first;
            group.DataChange += Handler("b");
            // Handler("b") captures a different name, so its delegate has a different target and
            // does not equal first. Only first's helper is removed.
            group.DataChange -= first;
            Raise();
            Assert.Equal(new[] { "b:7:2:11,12:1.5,on" }, received);
        }

        [Fact]
        public void AHandlerAddedTwiceIsRemovedTwice()
        {
            DIOPCGroupEvent_Event group = new DIOPCGroupEvent_EventProvider(server);
            DIOPCGroupEvent_DataChangeEventHandler handler = Handler("a");
            group.DataChange += handler;
            group.DataChange += handler;
            // Only the first matching helper is removed, so one sink still receives the raise.
            group.DataChange -= handler;
            Raise();
            Assert.Single(received);
            // The last removal releases the connection point with Marshal.ReleaseComObject,
            // which takes only a COM object, so on the stand-in it throws after the Unadvise.
            Assert.Throws<ArgumentException>(() => group.DataChange -= handler);
            // The cookie was unadvised before the exception, so no sink is left on the container.
            Assert.Empty(server.Sinks<DIOPCGroupEvent>());
        }

        [Fact]
        public void DisposeUnadvisesEverySinkStillConnected()
        {
            var provider = new DIOPCGroupEvent_EventProvider(server);
            ((DIOPCGroupEvent_Event)provider).DataChange += Handler("a");
            ((DIOPCGroupEvent_Event)provider).DataChange += Handler("b");
            // Dispose runs Finalize, which unadvises both cookies through EventProviders.Release.
            // The exception that ReleaseComObject then throws is caught there, so Dispose returns
            // normally.
            provider.Dispose();
            Assert.Empty(server.Sinks<DIOPCGroupEvent>());
        }

        [Fact]
        public void ServerShutDownAndGlobalDataChangeReachTheirHandlers()
        {
            // Both providers wrap the same container, which returns a separate connection point
            // for each event interface.
            DIOPCServerEvent_Event opcServer = new DIOPCServerEvent_EventProvider(server);
            DIOPCGroupsEvent_Event groups = new DIOPCGroupsEvent_EventProvider(server);
            opcServer.ServerShutDown += reason => received.Add("shutdown:" + reason);
            groups.GlobalDataChange += (int transactionId, int groupHandle, int numItems, ref Array handles, ref Array values, ref Array qualities, ref Array stamps) =>
                received.Add("global:" + transactionId + ":" + groupHandle + ":" + string.Join(",", (int[])handles));
            server.RaiseGlobalDataChange(3, 99, new[] { 5 }, new object[] { 2 }, new short[] { 192 }, new[] { DateTime.Now });
            server.RaiseServerShutDown("maintenance");
            // The entries follow the order of the raise calls, because the container calls its
            // sinks synchronously.
            Assert.Equal(new[] { "global:3:99:5", "shutdown:maintenance" }, received);
        }
    }
}
