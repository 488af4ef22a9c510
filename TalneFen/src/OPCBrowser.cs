/*
 * Declares an enum of read-source values and the dual COM interface for browsing a server's
 * namespace. The interface has settable Filter, DataType and AccessRights properties and read-only
 * Organization, CurrentPosition and Count. It also has navigation calls, leaf and branch listing
 * calls and an enumerator. All work happens in the COM object, so this code fixes only names,
 * dispatch ids and marshalling.
 */
namespace TalneFen
{
    using System;
    using System.Collections;
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.Versioning;
    using System.Security.Permissions;

    /// <summary>
    /// These values are passed as the short Source argument of SyncRead and AsyncRefresh, so they
    /// need a (short) cast because the enum's underlying type is int.
    /// </summary>
    public enum OPCDataSource
    {
        OPCCache = 1,
        OPCDevice = 2
    }

    [ComImport, TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual), Guid("E79CC822-741F-4D1E-974E-1CE76B155FD6")]
    public interface OPCBrowser : IEnumerable
    {
        [DispId(0x60010000)]
        int Organization { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010000)] get; }

        /// <summary>
        /// The set and get accessors share one DispId, since a COM property's put and get use the
        /// same id.
        /// </summary>
        [DispId(0x60010001)]
        string Filter { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010001)] [param: In, MarshalAs(UnmanagedType.BStr)] set; [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010001)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(0x60010003)]
        short DataType { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010003)] [param: In] set; [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010003)] get; }

        [DispId(0x60010005)]
        int AccessRights { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010005)] [param: In] set; [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010005)] get; }

        [DispId(0x60010007)]
        string CurrentPosition { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010007)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(0x60010008)]
        int Count { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010008)] get; }

        /// <summary>
        /// Same _NewEnum pattern as IOPCGroups: DispId -4 plus the enumerator custom marshaler lets
        /// foreach walk the browser.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FRestricted), DispId(-4), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalCookie="", MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        IEnumerator GetEnumerator();
        [DispId(0x6001000a), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string Item([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        [DispId(0x6001000b), MethodImpl(MethodImplOptions.InternalCall)]
        void ShowBranches();
        /// <summary>
        /// Flat is an optional VARIANT. A C# caller may leave it out, and the runtime then passes a
        /// value the server sees as a missing argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6001000c)]
        void ShowLeafs([In, Optional, MarshalAs(UnmanagedType.Struct)] object Flat);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6001000d)]
        void MoveUp();
        [DispId(0x6001000e), MethodImpl(MethodImplOptions.InternalCall)]
        void MoveToRoot();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6001000f)]
        void MoveDown([In, MarshalAs(UnmanagedType.BStr)] string Branch);
        /// <summary>
        /// Branches is a SAFEARRAY passed by reference, unlike MoveDown, which takes a single
        /// branch name as a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010010)]
        void MoveTo([In] ref Array  Branches);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010011)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetItemID([In, MarshalAs(UnmanagedType.BStr)] string Leaf);
        /// <summary>
        /// Returns a VARIANT rather than a typed array, so the caller has to test and cast the
        /// result.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010012)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetAccessPaths([In, MarshalAs(UnmanagedType.BStr)] string ItemID);
    }
}
