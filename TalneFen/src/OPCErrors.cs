/*
 * Named int codes; GetErrorString takes an int, so a member must be cast when passed. Under the
 * COM rule that a negative HRESULT means failure, OPCUnsupportedRate, OPCClamp and OPCInuse, the
 * three positive members, would count as success codes. A test for a negative value alone
 * therefore does not catch them.
 */
namespace TalneFen
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices.CustomMarshalers;
    using System.Runtime.Versioning;
    using System.Security.Permissions;

    public enum OPCErrors
    {
        OPCInvalidHandle = -1073479679,
        OPCBadType = -1073479676,
        OPCPublic = -1073479675,
        OPCBadRights = -1073479674,
        OPCUnknownItemID = -1073479673,
        OPCInvalidItemID = -1073479672,
        OPCInvalidFilter = -1073479671,
        OPCUnknownPath = -1073479670,
        OPCRange = -1073479669,
        OPCDuplicateName = -1073479668,
        OPCUnsupportedRate = 0x4000d,
        OPCClamp = 0x4000e,
        OPCInuse = 0x4000f,
        OPCInvalidConfig = -1073479664,
        OPCNotFound = -1073479663,
        OPCInvalidPID = -1073479165
    }
}
