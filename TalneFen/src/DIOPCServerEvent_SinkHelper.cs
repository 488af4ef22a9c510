/*
 * Forwards the ServerShutDown callback of DIOPCServerEvent to a delegate field. Leaving that field
 * null makes the sink ignore the callback.
 */
namespace TalneFen
{
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class DIOPCServerEvent_SinkHelper : DIOPCServerEvent
    {
        public int m_dwCookie = 0;
        public DIOPCServerEvent_ServerShutDownEventHandler m_ServerShutDownDelegate = null;

        internal DIOPCServerEvent_SinkHelper()
        {
        }

        /// <summary>
        /// Reason reaches the handler as the managed string marshalled from the callback, and it is
        /// not checked for null here.
        /// </summary>
        public void ServerShutDown(string Reason)
        {
            if (this.m_ServerShutDownDelegate != null)
            {
                this.m_ServerShutDownDelegate(Reason);
            }
        }
    }
}
