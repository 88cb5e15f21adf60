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
