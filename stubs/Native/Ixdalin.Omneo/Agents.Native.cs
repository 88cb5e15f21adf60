// Stand-in for the native (C++) half of this host's OMNEO agents (part 036: ARNI agent, bridge agent,
// diagnostics, neighbour-discovery agent). Each native agent is one object of the process: it is started and
// stopped, keeps the configuration it is given and its statistics counters. The object numbers and the ARNI
// device ports come from stubs/Native/NativeSettings.xml.
using System;
using System.Collections.Generic;
using System.Globalization;
using Stubs.Native;

namespace Natives
{
    public struct OmneoBridgeAgent
    {
    }

    public struct OmneoDiagnostics
    {
    }

    public struct OmneoNeighborDiscoveryAgent
    {
        public uint m_objectNumber;
        public bool m_lockable;
        public bool m_running;
    }

    /// <summary>State of a native agent of this process.</summary>
    public sealed class AgentState
    {
        public bool Running;
        public readonly Dictionary<string, object[]> Configuration = new Dictionary<string, object[]>();
        public uint HeapStatisticsClears;
        public uint StackStatisticsClears;
        public uint PerformanceIndicatorClears;
    }
}

internal static unsafe class UnsafeNativeMethods
{
    internal static readonly Natives.AgentState Arni = new Natives.AgentState();

    internal static uint OmneoArniAgentID { get { return uint.Parse(NativeSettings.Get("Omneo.ArniAgentONo"), CultureInfo.InvariantCulture); } }
    internal static ushort OmneoArniAgentArniDevicePortInsecure { get { return ushort.Parse(NativeSettings.Get("Omneo.ArniDevicePortInsecure"), CultureInfo.InvariantCulture); } }
    internal static ushort OmneoArniAgentArniDevicePortSecure { get { return ushort.Parse(NativeSettings.Get("Omneo.ArniDevicePortSecure"), CultureInfo.InvariantCulture); } }

    internal static bool OmneoArniAgent_Initialize(IntPtr native) { lock (Arni) Arni.Running = true; return true; }
    internal static bool OmneoArniAgent_Shutdown(IntPtr native) { lock (Arni) Arni.Running = false; return true; }
    internal static void OmneoArniAgent_dtor() { lock (Arni) { Arni.Running = false; Arni.Configuration.Clear(); } }

    private static Ixdalin.Omneo.DataTypes.OmneoOcp1Status Configure(string what, params object[] values)
    {
        lock (Arni) Arni.Configuration[what] = values;
        return Ixdalin.Omneo.DataTypes.OmneoOcp1Status.OK;
    }

    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ConfigureGeneral(IntPtr native, Ixdalin.Omneo.DataTypes.OmneoArniDeviceType deviceType, object deviceName, object ipAddress, object subNetMask, object defaultGateway, object primaryDnsServer, object secondaryDnsServer, object dnsDomainName)
    { return Configure("General", deviceType, deviceName, ipAddress, subNetMask, defaultGateway, primaryDnsServer, secondaryDnsServer, dnsDomainName); }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ConfigureDhcp(IntPtr native, bool enable, object peerAddress, object dhcpSubnet, object subNetMask, object dnsServer, object defaultGateway, object rangeStart, object rangeEnd)
    { return Configure("Dhcp", enable, peerAddress, dhcpSubnet, subNetMask, dnsServer, defaultGateway, rangeStart, rangeEnd); }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ConfigureIgmp(IntPtr native, bool state, ushort version, ushort repetitionRate)
    { return Configure("Igmp", state, version, repetitionRate); }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ConfigureDns(IntPtr native, bool redundant, object dnsDomainName, object subnet, object netmask, object peerAddress, object parentAddress)
    { return Configure("Dns", redundant, dnsDomainName, subnet, netmask, peerAddress, parentAddress); }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ConfigureCarp(IntPtr native, bool enabled, ushort virtualHostId, object sharedIpAddress)
    { return Configure("Carp", enabled, virtualHostId, sharedIpAddress); }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ResetToDefault(IntPtr native)
    { lock (Arni) Arni.Configuration.Clear(); return Ixdalin.Omneo.DataTypes.OmneoOcp1Status.OK; }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoArniAgent_ConfigureDiagnosticsView(IntPtr native, bool enable, object userName, object passwordHash)
    { return Configure("DiagnosticsView", enable, userName, passwordHash); }
}

internal static unsafe partial class Module1
{
    internal static readonly Natives.AgentState Bridge = new Natives.AgentState();
    internal static readonly Natives.AgentState Diagnostics = new Natives.AgentState();

    internal static uint OmneoBridgeAgentObjectNumber { get { return uint.Parse(NativeSettings.Get("Omneo.BridgeAgentONo"), CultureInfo.InvariantCulture); } }
    internal static bool OmneoBridgeAgentInitialize(Natives.OmneoBridgeAgent* native) { lock (Bridge) Bridge.Running = true; return true; }
    internal static bool OmneoBridgeAgentShutdown(Natives.OmneoBridgeAgent* native) { lock (Bridge) Bridge.Running = false; return true; }
    internal static void OmneoBridgeAgentNativeDispose() { lock (Bridge) Bridge.Running = false; }

    internal static uint OmneoDiagnosticsObjectNumber { get { return uint.Parse(NativeSettings.Get("Omneo.DiagnosticsONo"), CultureInfo.InvariantCulture); } }
    internal static bool OmneoDiagnosticsInitialize(Natives.OmneoDiagnostics* native) { lock (Diagnostics) Diagnostics.Running = true; return true; }
    internal static bool OmneoDiagnosticsShutdown(Natives.OmneoDiagnostics* native) { lock (Diagnostics) Diagnostics.Running = false; return true; }
    internal static void OmneoDiagnosticsNativeDispose() { lock (Diagnostics) Diagnostics.Running = false; }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoDiagnosticsClearHeapStatistics(Natives.OmneoDiagnostics* native) { lock (Diagnostics) Diagnostics.HeapStatisticsClears++; return Ixdalin.Omneo.DataTypes.OmneoOcp1Status.OK; }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoDiagnosticsClearStackStatistics(Natives.OmneoDiagnostics* native) { lock (Diagnostics) Diagnostics.StackStatisticsClears++; return Ixdalin.Omneo.DataTypes.OmneoOcp1Status.OK; }
    internal static Ixdalin.Omneo.DataTypes.OmneoOcp1Status OmneoDiagnosticsClearPerformanceIndicators(Natives.OmneoDiagnostics* native) { lock (Diagnostics) Diagnostics.PerformanceIndicatorClears++; return Ixdalin.Omneo.DataTypes.OmneoOcp1Status.OK; }

    internal static Natives.OmneoNeighborDiscoveryAgent* OmneoNeighborDiscoveryAgentConstruct(Natives.OmneoNeighborDiscoveryAgent* self, uint objectNumber, bool lockable)
    {
        self->m_objectNumber = objectNumber;
        self->m_lockable = lockable;
        self->m_running = false;
        return self;
    }

    internal static bool OmneoNeighborDiscoveryAgentInitialize(Natives.OmneoNeighborDiscoveryAgent* self) { self->m_running = true; return true; }
    internal static bool OmneoNeighborDiscoveryAgentShutdown(Natives.OmneoNeighborDiscoveryAgent* self) { self->m_running = false; return true; }
}
