/*
 * Declares the creatable COM class behind IOPCGroups. Its members repeat the interface's DispIds,
 * so late-bound and vtable calls reach the same server methods. A GlobalDataChange event is tied
 * to the DIOPCGroupsEvent source interface. Enumeration goes through the _NewEnum id with a custom
 * marshaler, and Item is the default member under DispId 0. Lookups, removals and public-group
 * calls pass their specifier as a VARIANT.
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

    [Guid("3088F151-40A7-4B34-9384-56F1BC1DEE9C"), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces("TalneFen.DIOPCGroupsEvent\0\0"), TypeLibType(TypeLibTypeFlags.FCanCreate), ComImport, DefaultMember("Item")]
    public class OPCGroupsClass : IOPCGroups, OPCGroups, DIOPCGroupsEvent_Event, IEnumerable
    {
        public virtual extern event DIOPCGroupsEvent_GlobalDataChangeEventHandler GlobalDataChange;
        [DispId(-4), MethodImpl(MethodImplOptions.InternalCall), TypeLibFunc(TypeLibFuncFlags.FRestricted)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalCookie="", MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
        /// <summary>
        /// Item and GetOPCGroup take the same VARIANT specifier and both return an OPCGroup. The
        /// marshaller does not restrict the boxed type, so what a specifier may be is decided by
        /// the server.
        /// </summary>
        [DispId(0x0), MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern OPCGroup Item([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6001000e)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern OPCGroup Add([In, Optional, MarshalAs(UnmanagedType.Struct)] object Name);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6001000f)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern OPCGroup GetOPCGroup([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010010)]
        public virtual extern void RemoveAll();
        [DispId(0x60010011), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Remove([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        /// <summary>
        /// ConnectPublicGroup takes the name as a BSTR, while RemovePublicGroup takes a VARIANT
        /// specifier, so the two calls do not accept the same argument types.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010012)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern OPCGroup ConnectPublicGroup([In, MarshalAs(UnmanagedType.BStr)] string Name);
        [DispId(0x60010013), MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void RemovePublicGroup([In, MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
    }
}
