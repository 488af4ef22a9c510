/*
 * Declares the dual COM interface for reading and writing items by server handle. The synchronous
 * calls return values at once. The asynchronous calls return only per-handle Errors and a
 * CancelID, which AsyncCancel accepts. OPCGroupClass declares the same six members with the same
 * DispIds, and the two must stay in step.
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

    [ComImport, Guid("DC37E960-DAEA-4F78-A551-76D115F50045"), TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual), DefaultMember("OPCItems")]
    public interface IOPCGroup
    {
        /// <summary>
        /// Source is a short and OPCDataSource has an int underlying type, so its values need a
        /// cast. Qualities and TimeStamps come back as VARIANTs, not typed arrays.
        /// </summary>
        [DispId(0x60010014), MethodImpl(MethodImplOptions.InternalCall)]
        void SyncRead([In] short Source, [In] int NumItems, [In] ref Array  ServerHandles, out Array  Values, out Array  Errors, [Out, MarshalAs(UnmanagedType.Struct), Optional] out object Qualities, [MarshalAs(UnmanagedType.Struct), Optional, Out] out object TimeStamps);
        /// <summary>
        /// Both arrays go by reference and only Errors comes back, so written values are not
        /// returned to the caller.
        /// </summary>
        [DispId(0x60010015), MethodImpl(MethodImplOptions.InternalCall)]
        void SyncWrite([In] int NumItems, [In] ref Array  ServerHandles, [In] ref Array  Values, out Array  Errors);
        [DispId(0x60010016), MethodImpl(MethodImplOptions.InternalCall)]
        void AsyncRead([In] int NumItems, [In] ref Array  ServerHandles, out Array  Errors, [In] int TransactionID, out int CancelID);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010017)]
        void AsyncWrite([In] int NumItems, [In] ref Array  ServerHandles, [In] ref Array  Values, out Array  Errors, [In] int TransactionID, out int CancelID);
        [DispId(0x60010018), MethodImpl(MethodImplOptions.InternalCall)]
        void AsyncRefresh([In] short Source, [In] int TransactionID, out int CancelID);
        [DispId(0x60010019), MethodImpl(MethodImplOptions.InternalCall)]
        void AsyncCancel([In] int CancelID);
    }
}
