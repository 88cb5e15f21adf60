// Stand-in for the native (C++) half of the OMNEO proxies (part 046: ARNI agent, bridge agent, diagnostics,
// firmware manager; 036: serial number agent): each call is a command to the session's device. The stand-in
// devices (stubs/Devices) hold no ARNI, bridge or diagnostics agent, so a device answers BadONo (no such object);
// the serial number and the installed OS packages come from the device. Without an open session the command is
// an invalid request.
using Oca.Ocf;

namespace Natives
{
    public enum OmneoArniDeviceType : byte
    {
    }
}

internal static unsafe partial class NativeMethods
{
    /// <summary>The answer of the session's device to a command for an agent it does not hold.</summary>
    private static Natives.OcaStatus AgentCommand(ushort sessionID)
    {
        return OcaCommandHandlerController.Instance.IsSessionIDValid(sessionID)
            ? (Natives.OcaStatus)(byte)Oca.Occ.DataTypes.Framework.OcaStatus.BadONo
            : NoSession;
    }

    internal const Natives.OcaStatus NoSession = (Natives.OcaStatus)(byte)Oca.Occ.DataTypes.Framework.OcaStatus.InvalidRequest;

    internal static Natives.OcaStatus ArniConfigureGeneral(ushort sessionID, Natives.OmneoArniDeviceType deviceType, global::OcaString* deviceName, global::OcaString* ipAddress, global::OcaString* subNetMask, global::OcaString* defaultGateway, global::OcaString* primaryDnsServer, global::OcaString* secondaryDnsServer, global::OcaString* dnsDomainName) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndConfigureGeneral(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniConfigureDhcp(ushort sessionID, bool enable, global::OcaString* peerAddress, global::OcaString* dhcpSubnet, global::OcaString* subNetMask, global::OcaString* dnsServer, global::OcaString* defaultGateway, global::OcaString* rangeStart, global::OcaString* rangeEnd) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndConfigureDhcp(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniConfigureIgmp(ushort sessionID, bool state, ushort version, ushort repetitionRate) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndConfigureIgmp(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniConfigureDns(ushort sessionID, bool redundant, global::OcaString* dnsDomainName, global::OcaString* subnet, global::OcaString* netmask, global::OcaString* peerAddress, global::OcaString* parentAddress) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndConfigureDns(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniConfigureCarp(ushort sessionID, bool enabled, ushort virtualHostId, global::OcaString* sharedIpAddress) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndConfigureCarp(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniResetToDefault(ushort sessionID) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndResetToDefault(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniConfigureDiagnosticsView(ushort sessionID, bool enable, global::OcaString* userName, global::OcaString* passwordHash) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus ArniEndConfigureDiagnosticsView(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
    internal static Natives.OcaStatus BridgeEndSetRemoteBridges(ushort sessionID, uint handle) { return AgentCommand(sessionID); }
}

internal static unsafe partial class NativeModule
{
    internal static Natives.OcaStatus OmneoDiagnosticsClearHeapStatistics(ushort sessionID) { return NativeMethods.DiagnosticsCommand(sessionID); }
    internal static Natives.OcaStatus OmneoDiagnosticsEndClearHeapStatistics(ushort sessionID, uint handle) { return NativeMethods.DiagnosticsCommand(sessionID); }
    internal static Natives.OcaStatus OmneoDiagnosticsClearStackStatistics(ushort sessionID) { return NativeMethods.DiagnosticsCommand(sessionID); }
    internal static Natives.OcaStatus OmneoDiagnosticsEndClearStackStatistics(ushort sessionID, uint handle) { return NativeMethods.DiagnosticsCommand(sessionID); }
    internal static Natives.OcaStatus OmneoDiagnosticsClearPerformanceIndicators(ushort sessionID) { return NativeMethods.DiagnosticsCommand(sessionID); }
    internal static Natives.OcaStatus OmneoDiagnosticsEndClearPerformanceIndicators(ushort sessionID, uint handle) { return NativeMethods.DiagnosticsCommand(sessionID); }

    /// <summary>Serial number of the session's device.</summary>
    internal static Natives.OcaStatus OmneoSerialNumberAgentGetSerialNumber(ushort sessionID, out string serialNumber)
    {
        var session = OcaCommandHandlerController.Instance.GetSession(sessionID);
        serialNumber = session?.Device.Serial;
        return null != session ? Natives.OcaStatus.OK : NativeMethods.NoSession;
    }

    /// <summary>Installed version of an OS component package of the session's device; ParameterOutOfRange if not installed.</summary>
    internal static Natives.OcaStatus OmneoFirmwareManagerGetOperatingSystemComponentVersion(ushort sessionID, string packageName, out string version)
    {
        var session = OcaCommandHandlerController.Instance.GetSession(sessionID);
        version = session?.Device.GetPackageVersion(packageName);
        return null == session ? NativeMethods.NoSession : null != version ? Natives.OcaStatus.OK : Natives.OcaStatus.ParameterOutOfRange;
    }
}

internal static unsafe partial class NativeMethods
{
    internal static Natives.OcaStatus DiagnosticsCommand(ushort sessionID)
    {
        return AgentCommand(sessionID);
    }
}

// Namespaces of the outside OCA library that OmneoNeighborDiscoveryAgentProxy.cs and the neighbour-discovery
// event args import and use no type of:
// the stand-in declares them empty.
namespace Oca.Occ.DataTypes.Framework.DataModel
{
}

namespace Oca.Occ.Proxies.Dispatching
{
}

namespace Oca.Occ.Proxies.OcaSession
{
}

namespace Oca.Occ.Diagnostics
{
}

namespace Oca.Occ.Exceptions
{
}

// Namespaces of the outside OCA library that the OMNEO agents import and use no type of.
namespace Oca.Occ.ControlClasses.Framework
{
}

namespace Oca.Occ.ControlClasses.Network
{
}

namespace Oca.Occ.Proxies.Framework
{
}

namespace Oca.Occ.Proxies.Framework.Events
{
}

namespace Oca.Occ.DataTypes.Framework.Errors
{
}

namespace Oca.Occ.DataTypes.Framework.Metadata
{
}
