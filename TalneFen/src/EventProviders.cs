namespace TalneFen
{
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    /// <summary>
    /// The other half of the event providers (the first is EventProviderConnections.cs): the events forward to the add_ and remove_ methods,
    /// and Finalize, which Dispose calls, unadvises every sink still connected and releases the
    /// connection point.
    /// </summary>
    internal sealed partial class DIOPCGroupEvent_EventProvider
    {
        event DIOPCGroupEvent_DataChangeEventHandler DIOPCGroupEvent_Event.DataChange { add { add_DataChange(value); } remove { remove_DataChange(value); } }
        event DIOPCGroupEvent_AsyncReadCompleteEventHandler DIOPCGroupEvent_Event.AsyncReadComplete { add { add_AsyncReadComplete(value); } remove { remove_AsyncReadComplete(value); } }
        event DIOPCGroupEvent_AsyncWriteCompleteEventHandler DIOPCGroupEvent_Event.AsyncWriteComplete { add { add_AsyncWriteComplete(value); } remove { remove_AsyncWriteComplete(value); } }
        event DIOPCGroupEvent_AsyncCancelCompleteEventHandler DIOPCGroupEvent_Event.AsyncCancelComplete { add { add_AsyncCancelComplete(value); } remove { remove_AsyncCancelComplete(value); } }

#pragma warning disable CS0465
        public void Finalize()
#pragma warning restore CS0465
        {
            EventProviders.Release(this, m_ConnectionPoint, m_aEventSinkHelpers, sink => ((DIOPCGroupEvent_SinkHelper)sink).m_dwCookie);
        }
    }

    internal sealed partial class DIOPCGroupsEvent_EventProvider
    {
        event DIOPCGroupsEvent_GlobalDataChangeEventHandler DIOPCGroupsEvent_Event.GlobalDataChange { add { add_GlobalDataChange(value); } remove { remove_GlobalDataChange(value); } }

#pragma warning disable CS0465
        public void Finalize()
#pragma warning restore CS0465
        {
            EventProviders.Release(this, m_ConnectionPoint, m_aEventSinkHelpers, sink => ((DIOPCGroupsEvent_SinkHelper)sink).m_dwCookie);
        }
    }

    internal sealed partial class DIOPCServerEvent_EventProvider
    {
        event DIOPCServerEvent_ServerShutDownEventHandler DIOPCServerEvent_Event.ServerShutDown { add { add_ServerShutDown(value); } remove { remove_ServerShutDown(value); } }

#pragma warning disable CS0465
        public void Finalize()
#pragma warning restore CS0465
        {
            EventProviders.Release(this, m_ConnectionPoint, m_aEventSinkHelpers, sink => ((DIOPCServerEvent_SinkHelper)sink).m_dwCookie);
        }
    }

    internal static class EventProviders
    {
        /// <summary>
        /// Under the provider's lock, unadvises each sink's cookie and releases the connection
        /// point, if there is one; a failure is ignored, as the object is being given up.
        /// </summary>
        internal static void Release(object provider, IConnectionPoint connectionPoint, ArrayList sinks, System.Func<object, int> cookie)
        {
            lock (provider)
            {
                try
                {
                    if (connectionPoint != null)
                    {
                        foreach (object sink in sinks)
                        {
                            connectionPoint.Unadvise(cookie(sink));
                        }
                        Marshal.ReleaseComObject(connectionPoint);
                    }
                }
                catch (System.Exception)
                {
                }
            }
        }
    }
}
