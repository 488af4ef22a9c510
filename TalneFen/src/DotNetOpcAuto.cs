/*
 * Declares the COM contracts that the sink helpers implement and the managed delegate types they
 * forward to. Three dispatch-only event interfaces describe their callbacks by DispId, so a call
 * made through IDispatch reaches the matching method by number rather than by name. Each delegate
 * repeats its event method's parameters exactly, which lets a sink pass arguments straight through
 * without conversion. IOPCActivator is a separate dual interface whose Attach method returns an
 * OPCServer.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace TalneFen
{
    /// <summary>
    /// ComImport with InterfaceIsIDispatch marks this as an existing dispinterface identified by
    /// its Guid. Its members are reached through IDispatch::Invoke using the DispId values, so
    /// changing a DispId breaks the mapping to incoming calls.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible), Guid("9F752E9F-E509-4B5F-B607-B4FE4781D99B")]
    public interface DIOPCGroupEvent
    {
        /// <summary>
        /// PreserveSig keeps the signature exactly as declared, with no HRESULT-to-exception
        /// rewriting.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        void DataChange([In] int TransactionID,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array ItemValues,[In] ref System.Array Qualities,[In] ref System.Array TimeStamps);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(2)]
        void AsyncReadComplete([In] int TransactionID,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array ItemValues,[In] ref System.Array Qualities,[In] ref System.Array TimeStamps,[In] ref System.Array Errors);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(3)]
        void AsyncWriteComplete([In] int TransactionID,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array Errors);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(4)]
        void AsyncCancelComplete([In] int CancelID);
    }
   
    /// <summary>
    /// Follows the same dispatch-only pattern as DIOPCGroupEvent, with one callback that carries a
    /// group handle in addition to the per-item arrays.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("7801E80B-3F5B-4F65-9AC8-2C50213D6E13")]
    public interface DIOPCGroupsEvent
    {
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        void GlobalDataChange([In] int TransactionID,[In] int GroupHandle,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array ItemValues,[In] ref System.Array Qualities,[In] ref System.Array TimeStamps);
    }
  
    [ComImport, TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible), InterfaceType(ComInterfaceType.InterfaceIsIDispatch),  Guid("ABAC1580-2CAE-469C-B35E-E2BAB7DDD919") ]
    public interface DIOPCServerEvent
    {
        /// <summary>
        /// MarshalAs BStr converts the incoming COM BSTR into a managed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        void ServerShutDown([In, MarshalAs(UnmanagedType.BStr)] string Reason);
    }
 
    /// <summary>
    /// ComVisible(false) keeps these delegate types out of anything exported to COM, so they serve
    /// managed handlers only.
    /// </summary>
    [ComVisible(false)]
    public delegate void DIOPCGroupEvent_DataChangeEventHandler([In] int TransactionID,[In] int NumItems,[In]ref System.Array ClientHandles,[In]ref System.Array ItemValues,[In]ref System.Array Qualities,[In]ref System.Array TimeStamps);
    
  
    [ComVisible(false)]
    public delegate void DIOPCGroupEvent_AsyncReadCompleteEventHandler([In] int TransactionID,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array ItemValues,[In] ref System.Array Qualities,[In] ref System.Array TimeStamps,[In] ref System.Array Errors);
    
   
    [ComVisible(false)]
    public delegate void DIOPCGroupEvent_AsyncWriteCompleteEventHandler([In] int TransactionID,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array Errors);
 
    [ComVisible(false)]
    public delegate void DIOPCGroupEvent_AsyncCancelCompleteEventHandler([In] int CancelID);
   
    [ComVisible(false)]
    public delegate void DIOPCGroupsEvent_GlobalDataChangeEventHandler([In] int TransactionID,[In] int GroupHandle,[In] int NumItems,[In] ref System.Array ClientHandles,[In] ref System.Array ItemValues,[In] ref System.Array Qualities,[In] ref System.Array TimeStamps);
    
    [ComVisible(false)]
    public delegate void DIOPCServerEvent_ServerShutDownEventHandler([In, MarshalAs(UnmanagedType.BStr)] string Reason);

    /// <summary>
    /// FDual means this interface can be called either through its vtable or through IDispatch.
    /// </summary>
    [ComImport]
    [Guid("48BA9C63-26ED-4210-BE97-396CFD08658A")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    public interface IOPCActivator
    {
        /// <summary>
        /// Server is passed as a raw IUnknown and ProgID as a BSTR. NodeName is an optional object
        /// marshalled as a VARIANT through UnmanagedType.Struct. The result comes back as a COM
        /// interface pointer typed as OPCServer.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60020000)]
        [return: MarshalAs(UnmanagedType.Interface)]
        OPCServer Attach([In, MarshalAs(UnmanagedType.IUnknown)] object Server, [In, MarshalAs(UnmanagedType.BStr)] string ProgID, [In, MarshalAs(UnmanagedType.Struct), Optional] object NodeName);
    }

}
