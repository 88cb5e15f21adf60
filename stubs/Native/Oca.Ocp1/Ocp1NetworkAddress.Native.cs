// Stand-in for the native half of Oca.Ocp1.Ocp1NetworkAddress (host and port of an OCP.1 endpoint).

namespace Oca.Ocp1
{
    using Oca.Occ.DataTypes;
    using Stubs.Native.Ocp1;
    public sealed unsafe partial class Ocp1NetworkAddress
    {
        private global::Ocp1NetworkAddress* m_native;

        private Ocp1NetworkAddress(global::Ocp1NetworkAddress* value) : base()
        {
            m_native = (global::Ocp1NetworkAddress*)ZNewArray((uint)sizeof(global::Ocp1NetworkAddress));
            ZNewOcp1NetworkAddress(m_native, value);
        }

        ~Ocp1NetworkAddress() { Dispose(false); }

        /// <summary>Host name or IP address of the endpoint (018).</summary>
        public OcaString DestinationHostOrIPAddress => Natives.State<AddressState>(m_native)?.Host ?? new OcaString();

        public override string NetworkHost => DestinationHostOrIPAddress.Value;

        public override ushort NetworkPort => (ushort)Port;

        private static void* ZNewArray(uint size) { return Natives.NewArray(size); }

        private static void ZDeleteArray(void* p, uint size) { Natives.DeleteArray(p, size); }

        private static global::Ocp1NetworkAddress* ZNewOcp1NetworkAddress(global::Ocp1NetworkAddress* p, global::OcaString* host, ushort port)
        {
            return Natives.Attach(p, new AddressState { Host = OcaString.FromNative((System.IntPtr)host) ?? new OcaString(), Port = port });
        }

        private static global::Ocp1NetworkAddress* ZNewOcp1NetworkAddress(global::Ocp1NetworkAddress* p, global::Ocp1NetworkAddress* source)
        {
            AddressState s = Natives.State<AddressState>(source);
            return Natives.Attach(p, new AddressState { Host = s?.Host ?? new OcaString(), Port = s?.Port ?? 0 });
        }

        private void ZDeleteOcp1NetworkAddress()
        {
            Natives.Delete(m_native);
            m_native = null;
        }

        private static ushort ZGetPortNoConst(global::Ocp1NetworkAddress* p) { return Natives.State<AddressState>(p)?.Port ?? 0; }

        private static bool ZEquals(global::OcaNetworkAddress* a, global::OcaNetworkAddress* b)
        {
            AddressState x = Natives.State<AddressState>(a), y = Natives.State<AddressState>(b);
            return x != null && y != null && x.Port == y.Port && x.Host == y.Host;
        }
    }
}
