/*
 * Declares managed views of a COM automation server's item, item-collection and server objects,
 * plus the integer constants used with them. Every member carries a DispId and marshaling
 * attributes, so each call goes into the COM object and runs no managed code. The DispIds and
 * GUIDs must stay as written for calls to reach the right member. Values cross as VARIANTs, BSTRs
 * and SAFEARRAYs. The Quality integer read from an item is decoded with the OPCQuality,
 * OPCQualityLimits and OPCQualityStatus masks.
 */
namespace TalneFen {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Reflection;
    using System;
    using System.Collections;
    
    
    /// <summary>
    /// Dual interface for one item: its members can be called through the vtable or by DispId
    /// through IDispatch. DefaultMember("Value") together with DispId 0 on Value makes Value the
    /// default property for late-bound callers.
    /// </summary>
    [ComImport()]
    [Guid("6CD1DF31-FCAC-45F7-9470-36F1423B5112")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    [DefaultMember("Value")]
    public interface OPCItem {
        
        [DispId(1610743808)]
        OPCGroup Parent {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(1610743808)]
            get;
        }
        
        /// <summary>
        /// The get and set accessors share one DispId because IDispatch tells them apart by
        /// property-get versus property-put invocation, so both must keep the same id.
        /// </summary>
        [DispId(1610743809)]
        int ClientHandle {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743809)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743809)]
            [param: In()]
            set;
        }
        
        [DispId(1610743811)]
        int ServerHandle {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743811)]
            get;
        }
        
        [DispId(1610743812)]
        string AccessPath {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(1610743812)]
            get;
        }
        
        [DispId(1610743813)]
        int AccessRights {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743813)]
            get;
        }
        
        [DispId(1610743814)]
        string ItemID {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(1610743814)]
            get;
        }
        
        [DispId(1610743815)]
        bool IsActive {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743815)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743815)]
            [param: In()]
            set;
        }
        
        [DispId(1610743817)]
        short RequestedDataType {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743817)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743817)]
            [param: In()]
            set;
        }
        
        /// <summary>
        /// Returned as a VARIANT, so the caller gets a boxed object whose runtime type is set on
        /// the COM side, not by this declaration.
        /// </summary>
        [DispId(0)]
        object Value {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [DispId(0)]
            get;
        }
        
        /// <summary>
        /// A bit field decoded with the enums below. For 86: 86 &amp; 192 = 64
        /// (OPCQualityUncertain), 86 &amp; 252 = 84 (OPCStatusEGUExceeded) and 86 &amp; 3 = 2
        /// (OPCLimitHigh).
        /// </summary>
        [DispId(1610743820)]
        int Quality {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743820)]
            get;
        }
        
        /// <summary>
        /// A DateTime on a COM interface is marshaled as an OLE Automation DATE, which holds no
        /// time-zone field, so the resulting value carries no zone information.
        /// </summary>
        [DispId(1610743821)]
        DateTime TimeStamp {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743821)]
            get;
        }
        
        [DispId(1610743822)]
        short CanonicalDataType {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743822)]
            get;
        }
        
        [DispId(1610743823)]
        short EUType {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743823)]
            get;
        }
        
        [DispId(1610743824)]
        object EUInfo {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Struct)]
            [DispId(1610743824)]
            get;
        }
        
        /// <summary>
        /// Value, Quality and TimeStamp all come back boxed in VARIANTs. Quality must therefore be
        /// unboxed to an int before the quality masks can be applied.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743825)]
        void Read([In()] short Source, [Out()] [MarshalAs(UnmanagedType.Struct)] [Optional()] out object Value, [Out()] [MarshalAs(UnmanagedType.Struct)] [Optional()] out object Quality, [Out()] [MarshalAs(UnmanagedType.Struct)] [Optional()] out object TimeStamp);
        
        /// <summary>
        /// The object is sent as a VARIANT built from its runtime type, so the boxed type decides
        /// what arrives, for example an int becomes a 4-byte integer VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743826)]
        void Write([In()] [MarshalAs(UnmanagedType.Struct)] object Value);
    }
    
    /// <summary>
    /// Collection interface over items. Extending IEnumerable lets foreach walk it, and Item with
    /// DispId 0 is its default member.
    /// </summary>
    [ComImport()]
    [Guid("8A360CA7-F8D5-4A92-AB3C-D5DD4BF630F4")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    [DefaultMember("Item")]
    public interface OPCItems : IEnumerable {
        
        [DispId(1610743808)]
        OPCGroup Parent {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(1610743808)]
            get;
        }
        
        [DispId(1610743809)]
        short DefaultRequestedDataType {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743809)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743809)]
            [param: In()]
            set;
        }
        
        [DispId(1610743811)]
        string DefaultAccessPath {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(1610743811)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743811)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610743813)]
        bool DefaultIsActive {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743813)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743813)]
            [param: In()]
            set;
        }
        
        [DispId(1610743815)]
        int Count {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1610743815)]
            get;
        }
        
        /// <summary>
        /// DispId -4 is the standard new-enumerator id. The custom marshaler wraps the returned
        /// IEnumVARIANT as an IEnumerator, and new hides IEnumerable.GetEnumerator so foreach binds
        /// to this marshaled version.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [TypeLibFunc(TypeLibFuncFlags.FRestricted)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshal" +
            "ers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
        
        /// <summary>
        /// ItemSpecifier travels as a VARIANT, so the declaration puts no limit on its type; any
        /// boxed value, such as an index or a string, is passed on unchanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0)]
        OPCItem Item([In()] [MarshalAs(UnmanagedType.Struct)] object ItemSpecifier);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1610743818)]
        OPCItem GetOPCItem([In()] int ServerHandle);
        
        /// <summary>
        /// Scalar, single-item counterpart of AddItems. Because no PreserveSig is declared, a
        /// failing HRESULT is thrown as a COMException instead of being returned.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1610743819)]
        OPCItem AddItem([In()] [MarshalAs(UnmanagedType.BStr)] string ItemID, [In()] int ClientHandle);
        
        /// <summary>
        /// The in arrays are passed by ref as SAFEARRAYs, so C# needs variables typed exactly
        /// System.Array; an int[] variable will not bind to ref System.Array. ServerHandles and
        /// Errors are out parameters, so new managed arrays are created for them after the call
        /// returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743820)]
        void AddItems([In()] int NumItems, [In()] ref System.Array ItemIDs, [In()] ref System.Array ClientHandles, [Out()] out System.Array ServerHandles, [Out()] out System.Array Errors, [In()] [MarshalAs(UnmanagedType.Struct)] [Optional()] object RequestedDataTypes, [In()] [MarshalAs(UnmanagedType.Struct)] [Optional()] object AccessPaths);
        
        /// <summary>
        /// Same array rules as AddItems: ServerHandles must sit in a System.Array variable, and
        /// Errors is created afresh by the marshaler.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743821)]
        void Remove([In()] int NumItems, [In()] ref System.Array ServerHandles, [Out()] out System.Array Errors);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743822)]
        void Validate([In()] int NumItems, [In()] ref System.Array ItemIDs, [Out()] out System.Array Errors, [In()] [MarshalAs(UnmanagedType.Struct)] [Optional()] object RequestedDataTypes, [In()] [MarshalAs(UnmanagedType.Struct)] [Optional()] object AccessPaths);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743823)]
        void SetActive([In()] int NumItems, [In()] ref System.Array ServerHandles, [In()] bool ActiveState, [Out()] out System.Array Errors);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743824)]
        void SetClientHandles([In()] int NumItems, [In()] ref System.Array ServerHandles, [In()] ref System.Array ClientHandles, [Out()] out System.Array Errors);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743825)]
        void SetDataTypes([In()] int NumItems, [In()] ref System.Array ServerHandles, [In()] ref System.Array RequestedDataTypes, [Out()] out System.Array Errors);
    }
    
    public enum OPCNamespaceTypes {
        
        OPCHierarchical = 1,
        
        OPCFlat = 2,
    }
    
    /// <summary>
    /// The top two bits of the low byte carry the main quality, which is why OPCQualityMask and
    /// OPCQualityGood both equal 192. Enum.ToString on 192 cannot tell those two names apart.
    /// </summary>
    public enum OPCQuality {
        
        OPCQualityMask = 192,
        
        OPCQualityBad = 0,
        
        OPCQualityUncertain = 64,
        
        OPCQualityGood = 192,
    }
    
    /// <summary>
    /// The low two bits carry the limit. ANDing any quality with 3 yields 0 to 3, and each of those
    /// values has a name below.
    /// </summary>
    public enum OPCQualityLimits {
        
        OPCLimitMask = 3,
        
        OPCLimitOk = 0,
        
        OPCLimitLow = 1,
        
        OPCLimitHigh = 2,
        
        OPCLimitConst = 3,
    }
    
    /// <summary>
    /// Mask 252 keeps the quality bits too, so every status already includes its quality. Values
    /// 4–28 have top bits 0 (bad), 68–88 include 64 (uncertain), and 216 is 192 + 24 (good).
    /// </summary>
    public enum OPCQualityStatus {
        
        OPCStatusMask = 252,
        
        OPCStatusConfigError = 4,
        
        OPCStatusNotConnected = 8,
        
        OPCStatusDeviceFailure = 12,
        
        OPCStatusSensorFailure = 16,
        
        OPCStatusLastKnown = 20,
        
        OPCStatusCommFailure = 24,
        
        OPCStatusOutOfService = 28,
        
        OPCStatusLastUsable = 68,
        
        OPCStatusSensorCal = 80,
        
        OPCStatusEGUExceeded = 84,
        
        OPCStatusSubNormal = 88,
        
        OPCStatusLocalOverride = 216,
    }
    
    [ComImport()]
    [Guid("2A1B069C-BC3D-41AD-B73C-1161A8578A8D")]
    [ComSourceInterfaces("TalneFen.DIOPCServerEvent\0\0")]
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [DefaultMember("OPCGroups")]
    public partial class OPCServerClass : IOPCAutoServer, OPCServer, DIOPCServerEvent_Event {
        
        /// <summary>
        /// Using new on this ComImport class creates the COM object registered under its Guid. Each
        /// extern method forwards to that object, and a failed HRESULT is raised as an exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(1610743825)]
        public virtual extern object GetOPCServers([In()] [MarshalAs(UnmanagedType.Struct)] [Optional()] object Node);
        
        /// <summary>
        /// Node is an optional VARIANT. When a C# caller omits it, Type.Missing is sent in its
        /// place.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743826)]
        public virtual extern void Connect([In()] [MarshalAs(UnmanagedType.BStr)] string ProgID, [In()] [MarshalAs(UnmanagedType.Struct)] [Optional()] object Node);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743827)]
        public virtual extern void Disconnect();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(1610743828)]
        public virtual extern OPCBrowser CreateBrowser();
        
        /// <summary>
        /// Turns an int error code into text returned as a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(1610743829)]
        public virtual extern string GetErrorString([In()] int ErrorCode);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(1610743830)]
        public virtual extern object QueryAvailableLocaleIDs();
        
        /// <summary>
        /// The PropertyIDs array returned here has the type that GetItemProperties and
        /// LookupItemIDs take by ref. It can therefore be passed straight on, together with Count,
        /// for the same ItemID.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743831)]
        public virtual extern void QueryAvailableProperties([In()] [MarshalAs(UnmanagedType.BStr)] string ItemID, [Out()] out int Count, [Out()] out System.Array PropertyIDs, [Out()] out System.Array Descriptions, [Out()] out System.Array DataTypes);
        
        /// <summary>
        /// PropertyValues and Errors are out SAFEARRAYs, so fresh arrays are built after each call.
        /// PropertyIDs goes in by ref and must be held in a System.Array variable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743832)]
        public virtual extern void GetItemProperties([In()] [MarshalAs(UnmanagedType.BStr)] string ItemID, [In()] int Count, [In()] ref System.Array PropertyIDs, [Out()] out System.Array PropertyValues, [Out()] out System.Array Errors);
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743833)]
        public virtual extern void LookupItemIDs([In()] [MarshalAs(UnmanagedType.BStr)] string ItemID, [In()] int Count, [In()] ref System.Array PropertyIDs, [Out()] out System.Array NewItemIDs, [Out()] out System.Array Errors);
    }
    
    /// <summary>
    /// No member has the value 0, so default(OPCServerState) matches none of these names.
    /// </summary>
    public enum OPCServerState {
        
        OPCRunning = 1,
        
        OPCFailed = 2,
        
        OPCNoconfig = 3,
        
        OPCSuspended = 4,
        
        OPCTest = 5,
        
        OPCDisconnected = 6,
    }
}
