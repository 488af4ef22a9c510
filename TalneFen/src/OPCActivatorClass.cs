/*
 * Declares a creatable COM class whose single method, Attach, takes an existing server object as
 * IUnknown, a ProgID and an optional node name, and returns an OPCServer. Constructing it with new
 * activates the COM class identified by its Guid, which FCanCreate marks as creatable.
 */
namespace TalneFen
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.Versioning;
    using System.Security.Permissions;

    [ComImport, TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None), Guid("2596B3D9-E937-4BA1-A3B1-8B72124AF57D")]
    public class OPCActivatorClass : IOPCActivator, OPCActivator
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60010000)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern OPCServer Attach([In, MarshalAs(UnmanagedType.IUnknown)] object Server, [In, MarshalAs(UnmanagedType.BStr)] string ProgID, [In, Optional, MarshalAs(UnmanagedType.Struct)] object NodeName);
    }
}
