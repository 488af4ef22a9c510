/*
 * Receives the four group callbacks of the DIOPCGroupEvent dispatch interface and forwards each
 * one to a matching delegate field, with its arguments unchanged. Each method checks only its own
 * field and does nothing when that field is null, so a caller assigns just the handlers it needs.
 */
namespace TalneFen
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ClassInterfaceType.None stops a class interface from being generated, so COM reaches this
    /// object only through DIOPCGroupEvent. FHidden keeps the class out of type library browsers.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class DIOPCGroupEvent_SinkHelper : DIOPCGroupEvent
    {
        public DIOPCGroupEvent_AsyncCancelCompleteEventHandler m_AsyncCancelCompleteDelegate = null;
        public DIOPCGroupEvent_AsyncReadCompleteEventHandler m_AsyncReadCompleteDelegate = null;
        public DIOPCGroupEvent_AsyncWriteCompleteEventHandler m_AsyncWriteCompleteDelegate = null;
        public DIOPCGroupEvent_DataChangeEventHandler m_DataChangeDelegate = null;
        public int m_dwCookie = 0;

        /// <summary>
        /// The constructor is internal, so only code in this assembly can create the sink.
        /// </summary>
        internal DIOPCGroupEvent_SinkHelper()
        {
        }

        public void AsyncCancelComplete(int CancelID)
        {
            if (this.m_AsyncCancelCompleteDelegate != null)
            {
                this.m_AsyncCancelCompleteDelegate(CancelID);
            }
        }

        /// <summary>
        /// The arrays are passed by ref, so if a handler assigns a new array to a parameter, the
        /// caller of this method sees the new reference.
        /// </summary>
        public void AsyncReadComplete(int TransactionID, int NumItems, ref Array ClientHandles, ref Array ItemValues, ref Array Qualities, ref Array TimeStamps, ref Array Errors)
        {
            if (this.m_AsyncReadCompleteDelegate != null)
            {
                this.m_AsyncReadCompleteDelegate(TransactionID, NumItems, ref ClientHandles, ref ItemValues, ref Qualities, ref TimeStamps, ref Errors);
            }
        }

        public void AsyncWriteComplete(int TransactionID, int NumItems, ref Array ClientHandles, ref Array Errors)
        {
            if (this.m_AsyncWriteCompleteDelegate != null)
            {
                this.m_AsyncWriteCompleteDelegate(TransactionID, NumItems, ref ClientHandles, ref Errors);
            }
        }

        public void DataChange(int TransactionID, int NumItems, ref Array ClientHandles, ref Array ItemValues, ref Array Qualities, ref Array TimeStamps)
        {
            if (this.m_DataChangeDelegate != null)
            {
                this.m_DataChangeDelegate(TransactionID, NumItems, ref ClientHandles, ref ItemValues, ref Qualities, ref TimeStamps);
            }
        }
    }
}
