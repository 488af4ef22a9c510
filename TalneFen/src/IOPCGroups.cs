/*
 * Declares the dual COM collection of OPCGroup objects. Groups can be added, fetched, removed
 * singly or all at once, and public groups can be connected or removed, with every call forwarded
 * to the COM object. Enumeration and the default member use the standard dispatch ids, so C#
 * foreach and late-bound clients can both walk and index the collection.
 */
namespace TalneFen
{
    using System;
    using System.Collections;
    using System.Diagnostics.CodeAnalysis;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.Versioning;
    using System.Security.Permissions;

    [ComImport, DefaultMember("Item"), Guid("636E85DC-B386-4E13-B224-DC86FF6A96FA"), TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    public interface IOPCGroups : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard COM id for _NewEnum. The custom marshaler wraps the returned
        /// IEnumVARIANT as an IEnumerator, and new hides IEnumerable.GetEnumerator so this
        /// declaration keeps its place as the first member.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FRestricted), DispId(-4), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalCookie="", MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
        /// <summary>
        /// DispId 0 is the COM default-value id, which matches DefaultMember("Item") on the
        /// interface.
        /// </summary>
        [DispId(0), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        OPCGroup Item([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        [DispId(0x6001000e), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        OPCGroup Add([In, MarshalAs(UnmanagedType.Struct), Optional] object Name);
        [DispId(0x6001000f), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        OPCGroup GetOPCGroup([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        [DispId(0x60010010), MethodImpl(MethodImplOptions.InternalCall)]
        void RemoveAll();
        [DispId(0x60010011), MethodImpl(MethodImplOptions.InternalCall)]
        void Remove([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010012)]
        [return: MarshalAs(UnmanagedType.Interface)]
        OPCGroup ConnectPublicGroup([In, MarshalAs(UnmanagedType.BStr)] string Name);
        [DispId(0x60010013), MethodImpl(MethodImplOptions.InternalCall)]
        void RemovePublicGroup([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
    }
}
