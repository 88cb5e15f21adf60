// Stand-in for the native half of Oca.Ocp1.Ocp1NetworkSystemInterfaceID (a network interface: index, IP
// parameters, MAC), with 018's extra members, the (uint) constructor and CreateFromBase the callers use.

namespace Oca.Ocp1
{
    using System.Net.NetworkInformation;
    using System.Linq;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Network;
    using Stubs.Native.Ocp1;
    public sealed unsafe partial class Ocp1NetworkSystemInterfaceID
    {
        private global::Ocp1NetworkSystemInterfaceID* m_native;

        /// <summary>The interface of this host with the given index (0: the loopback interface).</summary>
        public Ocp1NetworkSystemInterfaceID(uint interfaceIndex) : base()
        {
            var s = new InterfaceState { InterfaceIndex = interfaceIndex, IpAddress = "127.0.0.1", SubnetMaskLength = 8, LinkUp = true };
            m_native = (global::Ocp1NetworkSystemInterfaceID*)ZNewArray((uint)sizeof(global::Ocp1NetworkSystemInterfaceID));
            Natives.Attach(m_native, s);
        }

        private Ocp1NetworkSystemInterfaceID(global::Ocp1NetworkSystemInterfaceID* value) : base()
        {
            m_native = (global::Ocp1NetworkSystemInterfaceID*)ZNewArray((uint)sizeof(global::Ocp1NetworkSystemInterfaceID));
            ZNewOcp1NetworkSystemInterfaceID(m_native, value);
        }

        ~Ocp1NetworkSystemInterfaceID() { Dispose(false); }

        /// <summary>The OCP.1 form of an interface id a device reported.</summary>
        public static Ocp1NetworkSystemInterfaceID CreateFromBase(OcaNetworkSystemInterfaceID source)
        {
            var own = source as Ocp1NetworkSystemInterfaceID;
            if (own != null) return new Ocp1NetworkSystemInterfaceID(own);
            var result = new Ocp1NetworkSystemInterfaceID(source?.ReportedInterfaceIndex ?? 0u);
            InterfaceState s = Natives.State<InterfaceState>(result.m_native);
            s.IpAddress = source?.ReportedIpAddress ?? string.Empty;
            s.MacAddress = source?.ReportedMacAddress ?? new byte[6];
            return result;
        }

        public OcaBlobFixedLen MacAddress => new OcaBlobFixedLen(State.MacAddress);
        public OcaString IpAddress => new OcaString(State.IpAddress);
        public OcaString DefaultGateway => new OcaString(State.DefaultGateway);
        public OcaString DnsServer => new OcaString(State.DnsServer);
        public OcaString DnsDomainName => new OcaString(State.DnsDomainName);

        private InterfaceState State => Natives.State<InterfaceState>(m_native) ?? new InterfaceState();

        private static void* ZNewArray(uint size) { return Natives.NewArray(size); }

        private static void ZDeleteArray(void* p, uint size) { Natives.DeleteArray(p, size); }

        private static global::Ocp1NetworkSystemInterfaceID* ZNewOcp1NetworkSystemInterfaceID(global::Ocp1NetworkSystemInterfaceID* p, global::Ocp1NetworkSystemInterfaceID* source)
        {
            return Natives.Attach(p, (Natives.State<InterfaceState>(source) ?? new InterfaceState()).Copy());
        }

        private void ZDeleteOcp1NetworkSystemInterfaceID()
        {
            Natives.Delete(m_native);
            m_native = null;
        }

        private static uint ZGetInterfaceIndexNoConst(global::Ocp1NetworkSystemInterfaceID* p) => Natives.State<InterfaceState>(p)?.InterfaceIndex ?? 0;
        private static byte ZGetSubnetMaskLengthNoConst(global::Ocp1NetworkSystemInterfaceID* p) => Natives.State<InterfaceState>(p)?.SubnetMaskLength ?? 0;
        private static bool ZGetLinkUpNoConst(global::Ocp1NetworkSystemInterfaceID* p) => Natives.State<InterfaceState>(p)?.LinkUp ?? false;
        private static ulong ZGetAdapterSpeedNoConst(global::Ocp1NetworkSystemInterfaceID* p) => Natives.State<InterfaceState>(p)?.AdapterSpeed ?? 0;
        private static byte ZGetIpParametersTypeNoConst(global::Ocp1NetworkSystemInterfaceID* p) => Natives.State<InterfaceState>(p)?.IpParametersType ?? 0;

        private static bool ZEquals(global::OcaNetworkSystemInterfaceID* a, global::OcaNetworkSystemInterfaceID* b)
        {
            InterfaceState x = Natives.State<InterfaceState>(a);
            return x != null && x.SameAs(Natives.State<InterfaceState>(b));
        }
    }
}
