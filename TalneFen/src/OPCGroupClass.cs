/*
 * Declares the creatable COM class behind IOPCGroup. It has the same six read, write, refresh and
 * cancel calls with matching DispIds. It also has four events bound to the DIOPCGroupEvent source
 * interface named in ComSourceInterfaces. No member has a managed body.
 */
namespace TalneFen
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.Versioning;
    using System.Security.Permissions;

    /// <summary>
    /// The ComSourceInterfaces string is a null-separated list ending in a double null, so it names
    /// exactly one source interface. ClassInterface None means no class interface is generated, so
    /// callers reach the object through its implemented interfaces.
    /// </summary>
    [Guid("DFE64768-CCD1-4576-A47D-05ACA1E69CED"), ComSourceInterfaces("TalneFen.DIOPCGroupEvent\0\0"), DefaultMember("OPCItems"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate), ComImport]
    public class OPCGroupClass : IOPCGroup, OPCGroup, DIOPCGroupEvent_Event
    {
        /// <summary>
        /// Extern events on a ComImport class have no managed backing field. Adding or removing a
        /// handler goes through the COM connection point of the source interface.
        /// </summary>
        public virtual extern event DIOPCGroupEvent_DataChangeEventHandler DataChange;
        public virtual extern event DIOPCGroupEvent_AsyncReadCompleteEventHandler AsyncReadComplete;
        public virtual extern event DIOPCGroupEvent_AsyncWriteCompleteEventHandler AsyncWriteComplete;
        public virtual extern event DIOPCGroupEvent_AsyncCancelCompleteEventHandler AsyncCancelComplete;
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010014)]
        public virtual extern void SyncRead([In] short Source, [In] int NumItems, [In] ref Array  ServerHandles, [Out] out Array  Values, [Out] out Array  Errors, [MarshalAs(UnmanagedType.Struct), Optional, Out] out object Qualities, [MarshalAs(UnmanagedType.Struct), Optional, Out] out object TimeStamps);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010015)]
        public virtual extern void SyncWrite([In] int NumItems, [In] ref Array  ServerHandles, [In] ref Array  Values, [Out] out Array  Errors);
        /// <summary>
        /// AsyncRead returns no values, only per-handle Errors and a CancelID. The caller-chosen
        /// TransactionID is passed to the server, and the CancelID can later be given to
        /// AsyncCancel.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010016)]
        public virtual extern void AsyncRead([In] int NumItems, [In] ref Array  ServerHandles, [Out] out Array  Errors, [In] int TransactionID, [Out] out int CancelID);
        [DispId(0x60010017), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AsyncWrite([In] int NumItems, [In] ref Array  ServerHandles, [In] ref Array  Values, [Out] out Array  Errors, [In] int TransactionID, [Out] out int CancelID);
        [DispId(0x60010018), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AsyncRefresh([In] short Source, [In] int TransactionID, [Out] out int CancelID);
        [DispId(0x60010019), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AsyncCancel([In] int CancelID);
    }
}
