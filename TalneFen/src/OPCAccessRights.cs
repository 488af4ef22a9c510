/*
 * Access-right values for OPCBrowser.AccessRights. That property is an int, so members must be
 * cast when assigned.
 */
namespace TalneFen
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.Versioning;
    using System.Security.Permissions;

    public enum OPCAccessRights
    {
        OPCReadable = 1,
        OPCWritable = 2
    }
}
