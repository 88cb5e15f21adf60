// Stand-in for the native half of Oca.Ocp1 (the C++ OCP.1 objects the 005/018 wrappers hold; own assembly
// Oca.Ocp1.Native, referenced privately by Oca.Ocp1 so its global struct names never reach the callers): each native object
// is a small block of unmanaged memory holding a handle to its managed state (host, port, interface data).
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using Oca.Occ.DataTypes;

using Stubs.Native;

/// <summary>Native OCA string (only passed through: its pointer is an OcaString handle).</summary>
public struct OcaString { }

/// <summary>Native base of the network address forms.</summary>
public struct OcaNetworkAddress { public IntPtr State; }

public struct OcaNetworkSystemInterfaceID { public IntPtr State; }

public struct Ocp1NetworkAddress { public IntPtr State; }

public struct Ocp1NetworkSystemInterfaceID { public IntPtr State; }

public struct Ocp1ConnectParameters { public IntPtr State; }

public struct Ocp1Network { public IntPtr State; }

public struct OcaNetworkNodeID { public IntPtr State; }

public struct Ocp1NetworkNodeID { public IntPtr State; }

public struct OcaNetworkSystemInterfaceDescriptor { public IntPtr State; }

public struct Ocp1NetworkSystemInterfaceDescriptor { public IntPtr State; }

public struct Ocp1UdpNetwork { public IntPtr State; }

namespace Stubs.Native.Ocp1
{
    /// <summary>State of a native network address.</summary>
    public sealed class AddressState
    {
        public Oca.Occ.DataTypes.OcaString Host;
        public ushort Port;
    }

    /// <summary>State of a native system interface id.</summary>
    public sealed class InterfaceState
    {
        public uint InterfaceIndex;
        public string IpAddress = string.Empty;
        public byte SubnetMaskLength;
        public string DefaultGateway = string.Empty;
        public string DnsServer = string.Empty;
        public string DnsDomainName = string.Empty;
        public bool LinkUp = true;
        public ulong AdapterSpeed;
        public byte IpParametersType;
        public byte[] MacAddress = new byte[6];

        public InterfaceState Copy() => (InterfaceState)MemberwiseClone();

        public bool SameAs(InterfaceState o) =>
            o != null && InterfaceIndex == o.InterfaceIndex && IpAddress == o.IpAddress && SubnetMaskLength == o.SubnetMaskLength &&
            DefaultGateway == o.DefaultGateway && DnsServer == o.DnsServer && DnsDomainName == o.DnsDomainName && LinkUp == o.LinkUp &&
            AdapterSpeed == o.AdapterSpeed && IpParametersType == o.IpParametersType && Convert.ToBase64String(MacAddress) == Convert.ToBase64String(o.MacAddress);
    }

    /// <summary>State of a native node id.</summary>
    public sealed class NodeState
    {
        public Oca.Occ.DataTypes.OcaString NodeID;
    }

    /// <summary>State of a native system interface descriptor.</summary>
    public sealed class DescriptorState
    {
        public uint InterfaceIndex;
        public byte SubnetMaskLength;
        public bool LinkUp;
        public ulong AdapterSpeed;
        public byte ParametersType;
        public int LinkType;
    }

    /// <summary>State of native connect parameters.</summary>
    public sealed class ConnectState
    {
        public ushort Port;
        public bool Secure;
        public Oca.HostInterface.Interfaces.SocketNetworkProtocolType Protocol;
    }

    public static unsafe class Natives
    {
        public static void* NewArray(uint size)
        {
            IntPtr p = Marshal.AllocHGlobal((int)size);
            for (int i = 0; i < size; i++) Marshal.WriteByte(p, i, 0);
            return (void*)p;
        }

        public static void DeleteArray(void* p, uint size)
        {
            if (p != null) Marshal.FreeHGlobal((IntPtr)p);
        }

        /// <summary>Puts a managed state into the native object at p.</summary>
        public static T* Attach<T>(T* p, object state) where T : unmanaged
        {
            *(IntPtr*)p = GCHandle.ToIntPtr(GCHandle.Alloc(state));
            return p;
        }

        public static TState State<TState>(void* p) where TState : class
        {
            if (p == null) return null;
            IntPtr h = *(IntPtr*)p;
            return h == IntPtr.Zero ? null : GCHandle.FromIntPtr(h).Target as TState;
        }

        /// <summary>Frees the state and the memory of the native object.</summary>
        public static void Delete(void* p)
        {
            if (p == null) return;
            IntPtr h = *(IntPtr*)p;
            if (h != IntPtr.Zero) GCHandle.FromIntPtr(h).Free();
            Marshal.FreeHGlobal((IntPtr)p);
        }
    }
}
