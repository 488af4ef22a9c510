// Stand-in for an OPC DA automation server's connection points: hands out one connection point per event interface of TalneFen, keeps the advised sinks by cookie and calls them when told to raise an event.
namespace OpcServer
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using TalneFen;

    public sealed class OpcConnectionPoints : IConnectionPointContainer
    {
        private const int CONNECT_E_NOCONNECTION = unchecked((int)0x80040200);
        private readonly Dictionary<Guid, ConnectionPoint> points = new Dictionary<Guid, ConnectionPoint>();

        public OpcConnectionPoints()
        {
            foreach (Type events in new[] { typeof(DIOPCGroupEvent), typeof(DIOPCGroupsEvent), typeof(DIOPCServerEvent) })
            {
                points[events.GUID] = new ConnectionPoint(this, events.GUID);
            }
        }

        /// <summary>
        /// The sinks advised on the connection point of the event interface T.
        /// </summary>
        public IReadOnlyList<T> Sinks<T>()
        {
            return points[typeof(T).GUID].Sinks.Values.Cast<T>().ToList();
        }

        public void RaiseDataChange(int transactionId, int[] clientHandles, object[] values, short[] qualities, DateTime[] timeStamps)
        {
            foreach (DIOPCGroupEvent sink in Sinks<DIOPCGroupEvent>())
            {
                Array handles = clientHandles, itemValues = values, itemQualities = qualities, stamps = timeStamps;
                sink.DataChange(transactionId, clientHandles.Length, ref handles, ref itemValues, ref itemQualities, ref stamps);
            }
        }

        public void RaiseGlobalDataChange(int transactionId, int groupHandle, int[] clientHandles, object[] values, short[] qualities, DateTime[] timeStamps)
        {
            foreach (DIOPCGroupsEvent sink in Sinks<DIOPCGroupsEvent>())
            {
                Array handles = clientHandles, itemValues = values, itemQualities = qualities, stamps = timeStamps;
                sink.GlobalDataChange(transactionId, groupHandle, clientHandles.Length, ref handles, ref itemValues, ref itemQualities, ref stamps);
            }
        }

        public void RaiseServerShutDown(string reason)
        {
            foreach (DIOPCServerEvent sink in Sinks<DIOPCServerEvent>())
            {
                sink.ServerShutDown(reason);
            }
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            if (!points.TryGetValue(riid, out ConnectionPoint point))
            {
                throw new COMException("No connection point for " + riid, CONNECT_E_NOCONNECTION);
            }
            ppCP = point;
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
        {
            // Throws NotImplementedException in this stub, while a COM connection point container
            // returns an enumerator over its connection points.
            throw new NotImplementedException();
        }

        private sealed class ConnectionPoint : IConnectionPoint
        {
            private readonly OpcConnectionPoints container;
            private readonly Guid iid;
            private int nextCookie = 1;
            internal readonly SortedDictionary<int, object> Sinks = new SortedDictionary<int, object>();

            internal ConnectionPoint(OpcConnectionPoints container, Guid iid)
            {
                this.container = container;
                this.iid = iid;
            }

            public void Advise(object pUnkSink, out int pdwCookie)
            {
                // This stub stores any sink as given, while a COM connection point queries the
                // sink for its outgoing interface and fails Advise with CONNECT_E_CANNOTCONNECT
                // when the sink lacks it.
                pdwCookie = nextCookie++;
                Sinks.Add(pdwCookie, pUnkSink);
            }

            public void Unadvise(int dwCookie)
            {
                if (!Sinks.Remove(dwCookie))
                {
                    throw new COMException("Unknown cookie " + dwCookie, CONNECT_E_NOCONNECTION);
                }
            }

            public void GetConnectionInterface(out Guid pIID)
            {
                pIID = iid;
            }

            public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
            {
                ppCPC = container;
            }

            public void EnumConnections(out IEnumConnections ppEnum)
            {
                // Throws NotImplementedException in this stub, while a COM connection point
                // returns an enumerator over its current connections.
                throw new NotImplementedException();
            }
        }
    }
}
