/*
 * Declares the dual COM interface for a server object. Through it, managed code calls Connect with
 * a ProgID and optional node, asks for a server list, gets an OPCBrowser, and turns an int code
 * into a string. It can also query locale IDs and item properties. No member has a managed body,
 * so each call crosses into the COM object. Strings go as BSTR, object parameters as VARIANT and
 * Array parameters as SAFEARRAY.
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

    [ComImport, TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual), DefaultMember("OPCGroups"), Guid("CAB0C53A-E6A6-4223-8AA2-14CAD6F14A3E")]
    public interface IOPCAutoServer
    {
        /// <summary>
        /// The runtime maps a ComImport interface's members to vtable slots in declaration order,
        /// so these members must not be reordered and none may be inserted between them.
        /// </summary>
        [DispId(0x60010011), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetOPCServers([Optional, MarshalAs(UnmanagedType.Struct), In] object Node);
        [DispId(0x60010012), MethodImpl(MethodImplOptions.InternalCall)]
        void Connect([In, MarshalAs(UnmanagedType.BStr)] string ProgID, [MarshalAs(UnmanagedType.Struct), Optional, In] object Node);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010013)]
        void Disconnect();
        [DispId(0x60010014), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        OPCBrowser CreateBrowser();
        [DispId(0x60010015), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetErrorString([In] int ErrorCode);
        [DispId(0x60010016), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object QueryAvailableLocaleIDs();
        [DispId(0x60010017), MethodImpl(MethodImplOptions.InternalCall)]
        void QueryAvailableProperties([In, MarshalAs(UnmanagedType.BStr)] string ItemID, out int Count, out Array  PropertyIDs, out Array  Descriptions, out Array  DataTypes);
        /// <summary>
        /// Count travels separately from the PropertyIDs array, and the marshaller does not check
        /// one against the other. The array is passed by reference, as the COM signature expects.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010018)]
        void GetItemProperties([MarshalAs(UnmanagedType.BStr), In] string ItemID, [In] int Count, [In] ref Array  PropertyIDs, out Array  PropertyValues, out Array  Errors);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010019)]
        void LookupItemIDs([In, MarshalAs(UnmanagedType.BStr)] string ItemID, [In] int Count, [In] ref Array  PropertyIDs, out Array  NewItemIDs, out Array  Errors);
    }
}
