// Stand-in for the native half of Oca.Ocp1.Ocp1ConnectParameters, with the constructor its callers use.

namespace Oca.Ocp1
{
    using Oca.HostInterface.Interfaces;
    using Oca.Occ.DataTypes;
    using Stubs.Native.Ocp1;
    public sealed unsafe partial class Ocp1ConnectParameters
    {
        private global::Ocp1ConnectParameters* m_native;

        /// <summary>Where to connect: host and port, transport, the browser that found it (may be null), device name,
        /// secure (TLS-PSK on the port) and the PSK identity.</summary>
        public Ocp1ConnectParameters(OcaString destinationHostOrIPAddress, OcaUint16 port, SocketNetworkProtocolType socketNetworkProtocolType,
            Ocp1ServiceBrowser serviceBrowser, OcaString deviceName, OcaBoolean secure, OcaString pskIdentity)
            : base(destinationHostOrIPAddress, (ushort)port, secure, serviceBrowser, deviceName, pskIdentity)
        {
            m_native = (global::Ocp1ConnectParameters*)Natives.NewArray((uint)sizeof(global::Ocp1ConnectParameters));
            Natives.Attach(m_native, new ConnectState { Port = (ushort)port, Secure = secure, Protocol = socketNetworkProtocolType });
        }

        private void OcaOP1ConnectParametersRelease_Wrapper()
        {
            Natives.Delete(m_native);
            m_native = null;
        }
    }
}

namespace Ocp1Library
{
    using Oca.HostInterface.Interfaces;
    using Oca.Occ.DataTypes;
    using Stubs.Native.Ocp1;
    /// <summary>Native transport enum (same values as the managed one).</summary>
    internal enum SocketNetworkProtocolType
    {
        TCP = 0,
        UDP = 1,
        IPv6dual = 2,
    }

    internal static unsafe class Ocp1ConnectParametersAccess
    {
        public static ushort Get_Port(global::Ocp1ConnectParameters* p) => Natives.State<ConnectState>(p)?.Port ?? 0;
        public static bool Get_Secure(global::Ocp1ConnectParameters* p) => Natives.State<ConnectState>(p)?.Secure ?? false;
        public static SocketNetworkProtocolType Get_SocketNetworkProtocolType(global::Ocp1ConnectParameters* p) => (SocketNetworkProtocolType)(int)(Natives.State<ConnectState>(p)?.Protocol ?? 0);
    }
}
