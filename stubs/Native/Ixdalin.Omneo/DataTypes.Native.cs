// Stand-in for the native (C++) half of the Ixdalin.Omneo data types (part 046): the native records of the
// neighbour-discovery chassis and port ids and of the RSTP port state, held as plain fields. Strings are kept
// as native copies of the OcaString they were built from.
using System;
using System.Runtime.InteropServices;


namespace Natives
{
    public enum OmneoNeighborDiscoveryChassisIdSubType : byte
    {
    }

    public enum OmneoNeighborDiscoveryPortIdSubType : byte
    {
    }

    public enum OmneoRstpPortState : byte
    {
    }

    public enum OmneoRstpPortRole : byte
    {
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoNeighborDiscoveryChassisId
    {
        public OmneoNeighborDiscoveryChassisIdSubType m_chassis_id_subtype;
        public IntPtr m_chassis_id;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoNeighborDiscoveryPortId
    {
        public OmneoNeighborDiscoveryPortIdSubType m_port_id_subtype;
        public IntPtr m_port_id;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoRstpPortStateInformation
    {
        public bool m_linkUp;
        public uint m_priority;
        public OmneoRstpPortState m_state;
        public uint m_portPathCost;
        public OmneoRstpPortRole m_portRole;
        public uint m_secsSinceLastChange;
    }
}

internal static unsafe partial class NativeModule
{
    /// <summary>A native copy of the string behind an OcaString's native handle.</summary>
    internal static IntPtr CopyString(global::OcaString* value)
    {
        Oca.Occ.DataTypes.OcaString s = Oca.Occ.DataTypes.OcaString.FromNative((IntPtr)value);
        return Marshal.StringToHGlobalUni(null != (object)s ? s.Value : string.Empty);
    }

    internal static Oca.Occ.DataTypes.OcaString GetString(IntPtr copy)
    {
        return new Oca.Occ.DataTypes.OcaString(Marshal.PtrToStringUni(copy));
    }

    internal static void FreeString(IntPtr copy)
    {
        Marshal.FreeHGlobal(copy);
    }

    internal static Natives.OmneoNeighborDiscoveryChassisId* ConstructOmneoNeighborDiscoveryChassisId(Natives.OmneoNeighborDiscoveryChassisId* self, Natives.OmneoNeighborDiscoveryChassisIdSubType type, global::OcaString* chassisId)
    {
        self->m_chassis_id_subtype = type;
        self->m_chassis_id = CopyString(chassisId);
        return self;
    }

    internal static bool OmneoNeighborDiscoveryChassisIdEquals(Natives.OmneoNeighborDiscoveryChassisId* lhs, Natives.OmneoNeighborDiscoveryChassisId* rhs)
    {
        return lhs->m_chassis_id_subtype == rhs->m_chassis_id_subtype
            && Marshal.PtrToStringUni(lhs->m_chassis_id) == Marshal.PtrToStringUni(rhs->m_chassis_id);
    }

    internal static Natives.OmneoNeighborDiscoveryPortId* ConstructOmneoNeighborDiscoveryPortId(Natives.OmneoNeighborDiscoveryPortId* self, Natives.OmneoNeighborDiscoveryPortIdSubType type, global::OcaString* portId)
    {
        self->m_port_id_subtype = type;
        self->m_port_id = CopyString(portId);
        return self;
    }

    internal static bool OmneoNeighborDiscoveryPortIdEquals(Natives.OmneoNeighborDiscoveryPortId* lhs, Natives.OmneoNeighborDiscoveryPortId* rhs)
    {
        return lhs->m_port_id_subtype == rhs->m_port_id_subtype
            && Marshal.PtrToStringUni(lhs->m_port_id) == Marshal.PtrToStringUni(rhs->m_port_id);
    }

    internal static Natives.OmneoRstpPortStateInformation* ConstructOmneoRstpPortStateInformation(Natives.OmneoRstpPortStateInformation* self, bool linkUp, uint priority, Natives.OmneoRstpPortState state, uint portPathCost, Natives.OmneoRstpPortRole role, uint secsSinceLastChange)
    {
        self->m_linkUp = linkUp;
        self->m_priority = priority;
        self->m_state = state;
        self->m_portPathCost = portPathCost;
        self->m_portRole = role;
        self->m_secsSinceLastChange = secsSinceLastChange;
        return self;
    }

    internal static bool OmneoRstpPortStateInformationEquals(Natives.OmneoRstpPortStateInformation* lhs, Natives.OmneoRstpPortStateInformation* rhs)
    {
        return lhs->m_linkUp == rhs->m_linkUp && lhs->m_priority == rhs->m_priority && lhs->m_state == rhs->m_state
            && lhs->m_portPathCost == rhs->m_portPathCost && lhs->m_portRole == rhs->m_portRole
            && lhs->m_secsSinceLastChange == rhs->m_secsSinceLastChange;
    }
}

namespace Natives
{
    public enum OmneoNeighborDiscoveryProtocolType : byte
    {
    }

    /// <summary>Native local port; 80 bytes, the stride of the native local port lists.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 80)]
    public struct OmneoNeighborDiscoveryLocalPort
    {
        public OmneoNeighborDiscoveryPortId m_localPort;
        public byte m_portIndex;
        public IntPtr m_portDescription;
    }

    /// <summary>Native remote port; 240 bytes, the stride of the native remote port lists.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 240)]
    public struct OmneoNeighborDiscoveryRemotePort
    {
        public ulong m_secondsKnown;
        public OmneoNeighborDiscoveryProtocolType m_protocolType;
        public OmneoNeighborDiscoveryPortId m_localPortID;
        public OmneoNeighborDiscoveryChassisId m_remoteChassisID;
        public OmneoNeighborDiscoveryPortId m_remotePortID;
        public IntPtr m_remoteSystemName;
        public IntPtr m_remoteSystemDescription;
        public IntPtr m_remoteSystemManagementIP;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoNeighborDiscoveryProtocolStatistics
    {
        public uint m_transmitted;
        public uint m_received;
        public uint m_discarded;
        public uint m_unrecognized;
        public uint m_agedout;
        public uint m_inserted;
        public uint m_deleted;
    }
}

/// <summary>Native functions of the neighbour-discovery records (046 Module1 names).</summary>
internal static unsafe partial class Module1
{
    internal static void* @new(uint size)
    {
        return NativeModule.@new(size);
    }

    internal static void delete(void* p)
    {
        NativeModule.delete(p);
    }

    private static Natives.OmneoNeighborDiscoveryPortId CopyPortId(Natives.OmneoNeighborDiscoveryPortId* value)
    {
        Natives.OmneoNeighborDiscoveryPortId copy = *value;
        copy.m_port_id = Marshal.StringToHGlobalUni(Marshal.PtrToStringUni(value->m_port_id));
        return copy;
    }

    private static bool PortIdEquals(Natives.OmneoNeighborDiscoveryPortId* lhs, Natives.OmneoNeighborDiscoveryPortId* rhs)
    {
        return NativeModule.OmneoNeighborDiscoveryPortIdEquals(lhs, rhs);
    }

    private static bool StringEquals(IntPtr lhs, IntPtr rhs)
    {
        return Marshal.PtrToStringUni(lhs) == Marshal.PtrToStringUni(rhs);
    }

    private static IntPtr CopyString(IntPtr value)
    {
        return Marshal.StringToHGlobalUni(Marshal.PtrToStringUni(value));
    }

    /// <summary>Constructs a local port from a port id, an index and a description.</summary>
    internal static Natives.OmneoNeighborDiscoveryLocalPort* ConstructLocalPort(Natives.OmneoNeighborDiscoveryLocalPort* self, Natives.OmneoNeighborDiscoveryPortId* portId, byte portIndex, global::OcaString* portDescription)
    {
        return ConstructLocalPort(self, portId, portIndex, NativeModule.CopyString(portDescription));
    }

    internal static Natives.OmneoNeighborDiscoveryLocalPort* ConstructLocalPort(Natives.OmneoNeighborDiscoveryLocalPort* self, Natives.OmneoNeighborDiscoveryPortId* portId, byte portIndex, IntPtr portDescription)
    {
        self->m_localPort = CopyPortId(portId);
        self->m_portIndex = portIndex;
        self->m_portDescription = portDescription == IntPtr.Zero ? IntPtr.Zero : CopyString(portDescription);
        return self;
    }

    internal static bool LocalPortsEqual(Natives.OmneoNeighborDiscoveryLocalPort* lhs, Natives.OmneoNeighborDiscoveryLocalPort* rhs)
    {
        return PortIdEquals(&lhs->m_localPort, &rhs->m_localPort) && lhs->m_portIndex == rhs->m_portIndex
            && StringEquals(lhs->m_portDescription, rhs->m_portDescription);
    }

    internal static void DestroyLocalPort(Natives.OmneoNeighborDiscoveryLocalPort* self)
    {
        Marshal.FreeHGlobal(self->m_localPort.m_port_id);
        Marshal.FreeHGlobal(self->m_portDescription);
    }

    /// <summary>Constructs a remote port.</summary>
    internal static Natives.OmneoNeighborDiscoveryRemotePort* ConstructRemotePort(Natives.OmneoNeighborDiscoveryRemotePort* self, ulong secondsKnown, Natives.OmneoNeighborDiscoveryProtocolType protocolType,
        Natives.OmneoNeighborDiscoveryPortId* localPortId, Natives.OmneoNeighborDiscoveryChassisId* remoteChassisId, Natives.OmneoNeighborDiscoveryPortId* remotePortId,
        global::OcaString* remoteSystemName, global::OcaString* remoteSystemDescription, global::OcaString* remoteSystemManagementIP)
    {
        IntPtr name = NativeModule.CopyString(remoteSystemName), description = NativeModule.CopyString(remoteSystemDescription), ip = NativeModule.CopyString(remoteSystemManagementIP);
        ConstructRemotePort(self, secondsKnown, protocolType, localPortId, remoteChassisId, remotePortId, name, description, ip);
        Marshal.FreeHGlobal(name);
        Marshal.FreeHGlobal(description);
        Marshal.FreeHGlobal(ip);
        return self;
    }

    internal static Natives.OmneoNeighborDiscoveryRemotePort* ConstructRemotePort(Natives.OmneoNeighborDiscoveryRemotePort* self, ulong secondsKnown, Natives.OmneoNeighborDiscoveryProtocolType protocolType,
        Natives.OmneoNeighborDiscoveryPortId* localPortId, Natives.OmneoNeighborDiscoveryChassisId* remoteChassisId, Natives.OmneoNeighborDiscoveryPortId* remotePortId,
        IntPtr remoteSystemName, IntPtr remoteSystemDescription, IntPtr remoteSystemManagementIP)
    {
        self->m_secondsKnown = secondsKnown;
        self->m_protocolType = protocolType;
        self->m_localPortID = CopyPortId(localPortId);
        self->m_remoteChassisID = *remoteChassisId;
        self->m_remoteChassisID.m_chassis_id = CopyString(remoteChassisId->m_chassis_id);
        self->m_remotePortID = CopyPortId(remotePortId);
        self->m_remoteSystemName = CopyString(remoteSystemName);
        self->m_remoteSystemDescription = CopyString(remoteSystemDescription);
        self->m_remoteSystemManagementIP = CopyString(remoteSystemManagementIP);
        return self;
    }

    internal static bool RemotePortsEqual(Natives.OmneoNeighborDiscoveryRemotePort* lhs, Natives.OmneoNeighborDiscoveryRemotePort* rhs)
    {
        return lhs->m_secondsKnown == rhs->m_secondsKnown && lhs->m_protocolType == rhs->m_protocolType
            && PortIdEquals(&lhs->m_localPortID, &rhs->m_localPortID)
            && NativeModule.OmneoNeighborDiscoveryChassisIdEquals(&lhs->m_remoteChassisID, &rhs->m_remoteChassisID)
            && PortIdEquals(&lhs->m_remotePortID, &rhs->m_remotePortID)
            && StringEquals(lhs->m_remoteSystemName, rhs->m_remoteSystemName)
            && StringEquals(lhs->m_remoteSystemDescription, rhs->m_remoteSystemDescription)
            && StringEquals(lhs->m_remoteSystemManagementIP, rhs->m_remoteSystemManagementIP);
    }

    internal static void DestroyRemotePort(Natives.OmneoNeighborDiscoveryRemotePort* self)
    {
        Marshal.FreeHGlobal(self->m_localPortID.m_port_id);
        Marshal.FreeHGlobal(self->m_remoteChassisID.m_chassis_id);
        Marshal.FreeHGlobal(self->m_remotePortID.m_port_id);
        Marshal.FreeHGlobal(self->m_remoteSystemName);
        Marshal.FreeHGlobal(self->m_remoteSystemDescription);
        Marshal.FreeHGlobal(self->m_remoteSystemManagementIP);
    }

    /// <summary>Constructs protocol statistics.</summary>
    internal static Natives.OmneoNeighborDiscoveryProtocolStatistics* ConstructProtocolStatistics(Natives.OmneoNeighborDiscoveryProtocolStatistics* self, uint transmitted, uint received, uint discarded, uint unrecognized, uint agedout, uint inserted, uint deleted)
    {
        self->m_transmitted = transmitted;
        self->m_received = received;
        self->m_discarded = discarded;
        self->m_unrecognized = unrecognized;
        self->m_agedout = agedout;
        self->m_inserted = inserted;
        self->m_deleted = deleted;
        return self;
    }

    internal static bool ProtocolStatisticsEqual(Natives.OmneoNeighborDiscoveryProtocolStatistics* lhs, Natives.OmneoNeighborDiscoveryProtocolStatistics* rhs)
    {
        return lhs->m_transmitted == rhs->m_transmitted && lhs->m_received == rhs->m_received && lhs->m_discarded == rhs->m_discarded
            && lhs->m_unrecognized == rhs->m_unrecognized && lhs->m_agedout == rhs->m_agedout && lhs->m_inserted == rhs->m_inserted
            && lhs->m_deleted == rhs->m_deleted;
    }
}

namespace Natives
{
    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoRedundantUnicastDevice
    {
        public IntPtr m_virtualIpAddress;
        public IntPtr m_deviceIpAddress1;
        public IntPtr m_deviceIpAddress2;
    }
}

/// <summary>Native functions of the redundant unicast device record (046 NativeMethods names).</summary>
internal static unsafe partial class NativeMethods
{
    internal static void* AllocateNative(uint size)
    {
        return NativeModule.@new(size);
    }

    internal static void FreeNative(void* p)
    {
        NativeModule.delete(p);
    }

    internal static Natives.OmneoRedundantUnicastDevice* ConstructRedundantUnicastDevice(Natives.OmneoRedundantUnicastDevice* self, global::OcaString* virtualIpAddress, global::OcaString* deviceIpAddress1, global::OcaString* deviceIpAddress2)
    {
        self->m_virtualIpAddress = NativeModule.CopyString(virtualIpAddress);
        self->m_deviceIpAddress1 = NativeModule.CopyString(deviceIpAddress1);
        self->m_deviceIpAddress2 = NativeModule.CopyString(deviceIpAddress2);
        return self;
    }

    internal static void DestroyRedundantUnicastDevice(Natives.OmneoRedundantUnicastDevice* self)
    {
        Marshal.FreeHGlobal(self->m_virtualIpAddress);
        Marshal.FreeHGlobal(self->m_deviceIpAddress1);
        Marshal.FreeHGlobal(self->m_deviceIpAddress2);
    }

    internal static bool RedundantUnicastDevicesEqual(Natives.OmneoRedundantUnicastDevice* lhs, Natives.OmneoRedundantUnicastDevice* rhs)
    {
        return Marshal.PtrToStringUni(lhs->m_virtualIpAddress) == Marshal.PtrToStringUni(rhs->m_virtualIpAddress)
            && Marshal.PtrToStringUni(lhs->m_deviceIpAddress1) == Marshal.PtrToStringUni(rhs->m_deviceIpAddress1)
            && Marshal.PtrToStringUni(lhs->m_deviceIpAddress2) == Marshal.PtrToStringUni(rhs->m_deviceIpAddress2);
    }
}

namespace Natives
{
    /// <summary>Native ARNI traffic counters at the offsets the wrapper reads (4, 8, 12, 16).</summary>
    [StructLayout(LayoutKind.Explicit, Size = 20)]
    public struct OmneoArniTraffic
    {
        [FieldOffset(4)] public uint m_rxTraffic;
        [FieldOffset(8)] public uint m_rxErrors;
        [FieldOffset(12)] public uint m_txTraffic;
        [FieldOffset(16)] public uint m_txErrors;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct OmneoDnsSubdomain
    {
        public IntPtr m_ipAddress;
        public IntPtr m_subdomain;
    }
}

internal static unsafe partial class Module1
{
    /// <summary>Constructs ARNI traffic counters.</summary>
    internal static Natives.OmneoArniTraffic* ConstructArniTraffic(Natives.OmneoArniTraffic* self, uint rxTraffic, uint rxErrors, uint txTraffic, uint txErrors)
    {
        *self = default(Natives.OmneoArniTraffic);
        self->m_rxTraffic = rxTraffic;
        self->m_rxErrors = rxErrors;
        self->m_txTraffic = txTraffic;
        self->m_txErrors = txErrors;
        return self;
    }

    internal static bool ArniTrafficEqual(Natives.OmneoArniTraffic* lhs, Natives.OmneoArniTraffic* rhs)
    {
        return lhs->m_rxTraffic == rhs->m_rxTraffic && lhs->m_rxErrors == rhs->m_rxErrors
            && lhs->m_txTraffic == rhs->m_txTraffic && lhs->m_txErrors == rhs->m_txErrors;
    }

    /// <summary>Constructs a DNS subdomain record.</summary>
    internal static Natives.OmneoDnsSubdomain* ConstructDnsSubdomain(Natives.OmneoDnsSubdomain* self, global::OcaString* ipAddress, global::OcaString* subdomain)
    {
        self->m_ipAddress = NativeModule.CopyString(ipAddress);
        self->m_subdomain = NativeModule.CopyString(subdomain);
        return self;
    }

    internal static bool DnsSubdomainsEqual(Natives.OmneoDnsSubdomain* lhs, Natives.OmneoDnsSubdomain* rhs)
    {
        return Marshal.PtrToStringUni(lhs->m_ipAddress) == Marshal.PtrToStringUni(rhs->m_ipAddress)
            && Marshal.PtrToStringUni(lhs->m_subdomain) == Marshal.PtrToStringUni(rhs->m_subdomain);
    }

    internal static void DestroyDnsSubdomain(Natives.OmneoDnsSubdomain* self)
    {
        Marshal.FreeHGlobal(self->m_ipAddress);
        Marshal.FreeHGlobal(self->m_subdomain);
    }
}
