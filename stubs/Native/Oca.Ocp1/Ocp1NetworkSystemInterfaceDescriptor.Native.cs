// Stand-in for the native half of Oca.Ocp1.Ocp1NetworkSystemInterfaceDescriptor (the full description of a
// network interface); the descriptor is rebuilt from its serialized fields once deserialization completes.
namespace Oca.Ocp1
{
    using System.Collections.ObjectModel;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Network;
    using Stubs.Native.Ocp1;

    public sealed unsafe partial class Ocp1NetworkSystemInterfaceDescriptor
    {
        private global::Ocp1NetworkSystemInterfaceDescriptor* m_native;
        private OcaString m_hostname;
        private OcaUint32 m_interfaceIndex;
        private OcaUint8 m_subnetMaskLength;
        private OcaString m_defaultGateway;
        private ReadOnlyCollection<OcaString> m_dnsServers;
        private OcaString m_dnsDomainName;
        private OcaBoolean m_linkUp;
        private OcaUint64 m_adapterSpeed;
        private Ocp1IPParametersType m_parametersType;
        private OcaBlobFixedLen m_macAddress;
        private OcaNetworkLinkType m_linkType;
        private Ocp1NetworkAddress m_networkAddress;

        private Ocp1NetworkSystemInterfaceDescriptor(global::Ocp1NetworkSystemInterfaceDescriptor* value) : base()
        {
            DescriptorState s = Natives.State<DescriptorState>(value) ?? new DescriptorState();
            m_interfaceIndex = s.InterfaceIndex;
            m_subnetMaskLength = s.SubnetMaskLength;
            m_linkUp = s.LinkUp;
            m_adapterSpeed = s.AdapterSpeed;
            m_parametersType = (Ocp1IPParametersType)s.ParametersType;
            m_linkType = (OcaNetworkLinkType)s.LinkType;
            CreateNative();
        }

        ~Ocp1NetworkSystemInterfaceDescriptor() { Dispose(false); }

        public OcaString Hostname => m_hostname;
        public OcaString DefaultGateway => m_defaultGateway;
        public ReadOnlyCollection<OcaString> DnsServers => m_dnsServers;
        public OcaString DnsDomainName => m_dnsDomainName;
        public OcaBlobFixedLen MacAddress => m_macAddress;
        public Ocp1NetworkAddress NetworkAddress => m_networkAddress;

        /// <summary>Builds the native descriptor from the deserialized fields.</summary>
        public void OnDeserialization(object sender)
        {
            if (null == m_native) CreateNative();
        }

        private void CreateNative()
        {
            m_native = (global::Ocp1NetworkSystemInterfaceDescriptor*)Natives.NewArray((uint)sizeof(global::Ocp1NetworkSystemInterfaceDescriptor));
            Natives.Attach(m_native, new DescriptorState
            {
                InterfaceIndex = m_interfaceIndex, SubnetMaskLength = m_subnetMaskLength, LinkUp = m_linkUp,
                AdapterSpeed = m_adapterSpeed, ParametersType = (byte)m_parametersType, LinkType = (int)m_linkType,
            });
        }

        private void ZDeleteOcp1NetworkSystemInterfaceDescriptor()
        {
            Natives.Delete(m_native);
            m_native = null;
        }

        private static uint ZGetInterfaceIndexNoConst(global::Ocp1NetworkSystemInterfaceDescriptor* p) => Natives.State<DescriptorState>(p)?.InterfaceIndex ?? 0;
        private static byte ZGetSubnetMaskLengthNoConst(global::Ocp1NetworkSystemInterfaceDescriptor* p) => Natives.State<DescriptorState>(p)?.SubnetMaskLength ?? 0;
        private static bool ZGetLinkUpNoConst(global::Ocp1NetworkSystemInterfaceDescriptor* p) => Natives.State<DescriptorState>(p)?.LinkUp ?? false;
        private static ulong ZGetAdapterSpeedNoConst(global::Ocp1NetworkSystemInterfaceDescriptor* p) => Natives.State<DescriptorState>(p)?.AdapterSpeed ?? 0;
        private static byte ZGetParametersTypeNoConst(global::Ocp1NetworkSystemInterfaceDescriptor* p) => Natives.State<DescriptorState>(p)?.ParametersType ?? 0;
        private static int ZGetLinkTypeNoConst(global::Ocp1NetworkSystemInterfaceDescriptor* p) => Natives.State<DescriptorState>(p)?.LinkType ?? 0;

        private static bool ZEquals(global::OcaNetworkSystemInterfaceDescriptor* a, global::OcaNetworkSystemInterfaceDescriptor* b)
        {
            DescriptorState x = Natives.State<DescriptorState>(a), y = Natives.State<DescriptorState>(b);
            return x != null && y != null && x.InterfaceIndex == y.InterfaceIndex && x.SubnetMaskLength == y.SubnetMaskLength &&
                   x.LinkUp == y.LinkUp && x.AdapterSpeed == y.AdapterSpeed && x.ParametersType == y.ParametersType && x.LinkType == y.LinkType;
        }
    }
}
