// Stand-in for the native half of Oca.Ocp1.Ocp1UdpNetwork (OCP.1 over UDP notifications): this host opens no
// UDP notification socket in the stand-in, so the socket calls fail and its ports are 0.
namespace Oca.Ocp1
{
    using Oca.Ocf;

    public partial class Ocp1UdpNetwork
    {
        private bool m_bDisposed;
        private long m_native;

        private void Ocp1UdpNetwork_Destructor() { m_native = 0L; }

        private static unsafe class NativeMethods
        {
            public static ushort GetUdpNotificationSocketPort(global::Ocp1UdpNetwork* p) => 0;
            public static ushort GetInsecureListenSocketPort(global::Ocp1UdpNetwork* p) => 0;
            public static bool OpenUdpNotificationSocket(global::Ocp1UdpNetwork* p, ushort port) => false;
            public static bool CloseUdpNotificationSocket(global::Ocp1UdpNetwork* p) => true;
            public static bool JoinUdpNotificationMulticastGroup(global::Ocp1UdpNetwork* p, Ocp1NetworkAddress address) => false;
            public static bool LeaveUdpNotificationMulticastGroup(global::Ocp1UdpNetwork* p, Ocp1NetworkAddress address) => false;
            public static bool IsSessionIDValid(global::Ocp1UdpNetwork* p, ushort sessionID) => OcaCommandHandlerController.Instance.IsSessionIDValid(sessionID);
        }
    }
}

namespace Oca.Ocp1.Events
{
    public partial class Ocp1UdpNetworkEventHandler
    {
        private bool m_bDisposed;

        private void Ocp1UdpNetworkEventHandler_Destructor() { }
    }
}
