/*
 * Forwards the single GlobalDataChange callback of DIOPCGroupsEvent to a delegate field, passing
 * the group handle and the per-item arrays through unchanged. If no delegate is set, the call is
 * ignored.
 */
namespace TalneFen
{
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class DIOPCGroupsEvent_SinkHelper : DIOPCGroupsEvent
    {
        public int m_dwCookie = 0;
        public DIOPCGroupsEvent_GlobalDataChangeEventHandler m_GlobalDataChangeDelegate = null;

        internal DIOPCGroupsEvent_SinkHelper()
        {
        }

        /// <summary>
        /// GroupHandle is forwarded as it arrives; this class keeps no per-group state of its own.
        /// </summary>
        public void GlobalDataChange(int TransactionID, int GroupHandle, int NumItems, ref Array ClientHandles, ref Array ItemValues, ref Array Qualities, ref Array TimeStamps)
        {
            if (this.m_GlobalDataChangeDelegate != null)
            {
                this.m_GlobalDataChangeDelegate(TransactionID, GroupHandle, NumItems, ref ClientHandles, ref ItemValues, ref Qualities, ref TimeStamps);
            }
        }
    }
}
