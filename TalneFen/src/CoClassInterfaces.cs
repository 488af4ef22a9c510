namespace TalneFen
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// The coclass interfaces: each joins its dispatch interface and its events, and names the
    /// class that "new" on it creates.
    /// </summary>
    [ComImport, Guid("CAB0C53A-E6A6-4223-8AA2-14CAD6F14A3E"), CoClass(typeof(OPCServerClass))]
    public interface OPCServer : IOPCAutoServer, DIOPCServerEvent_Event
    {
    }

    [ComImport, Guid("636E85DC-B386-4E13-B224-DC86FF6A96FA"), CoClass(typeof(OPCGroupsClass))]
    public interface OPCGroups : IOPCGroups, DIOPCGroupsEvent_Event
    {
    }

    [ComImport, Guid("DC37E960-DAEA-4F78-A551-76D115F50045"), CoClass(typeof(OPCGroupClass))]
    public interface OPCGroup : IOPCGroup, DIOPCGroupEvent_Event
    {
    }

    [ComImport, Guid("48BA9C63-26ED-4210-BE97-396CFD08658A"), CoClass(typeof(OPCActivatorClass))]
    public interface OPCActivator : IOPCActivator
    {
    }

    /// <summary>
    /// The events of the source interfaces. ComEventInterface names the provider that turns
    /// adding and removing a handler into Advise and Unadvise on the COM object's connection point.
    /// </summary>
    [ComEventInterface(typeof(DIOPCGroupEvent), typeof(DIOPCGroupEvent_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface DIOPCGroupEvent_Event
    {
        event DIOPCGroupEvent_DataChangeEventHandler DataChange;
        event DIOPCGroupEvent_AsyncReadCompleteEventHandler AsyncReadComplete;
        event DIOPCGroupEvent_AsyncWriteCompleteEventHandler AsyncWriteComplete;
        event DIOPCGroupEvent_AsyncCancelCompleteEventHandler AsyncCancelComplete;
    }

    [ComEventInterface(typeof(DIOPCGroupsEvent), typeof(DIOPCGroupsEvent_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface DIOPCGroupsEvent_Event
    {
        event DIOPCGroupsEvent_GlobalDataChangeEventHandler GlobalDataChange;
    }

    [ComEventInterface(typeof(DIOPCServerEvent), typeof(DIOPCServerEvent_EventProvider)), ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface DIOPCServerEvent_Event
    {
        event DIOPCServerEvent_ServerShutDownEventHandler ServerShutDown;
    }

    public partial class OPCServerClass
    {
        public virtual extern event DIOPCServerEvent_ServerShutDownEventHandler ServerShutDown;
    }
}
