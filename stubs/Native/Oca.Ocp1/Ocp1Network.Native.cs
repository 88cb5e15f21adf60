// Stand-in for the native half of Oca.Ocp1.Ocp1Network (the OCP.1 network of this host) and the registration
// values the native library held, which come from stubs/Native/NativeSettings.xml.

namespace Oca.Ocp1
{
    using Oca.Ocf;
    using Oca.Occ.DataTypes.Framework;
    using Stubs.Native;
    public partial class Ocp1Network
    {
        private unsafe global::Ocp1Network* m_native;
        private bool m_bDisposed;

        /// <summary>DNS-SD domain of the local link (setting Ocp1.LocalRegistrationDomain).</summary>
        public static string LocalRegistrationDomain => NativeSettings.Get("Ocp1.LocalRegistrationDomain");

        /// <summary>DNS-SD type of devices reached over TLS-PSK (setting Ocp1.SecureRegistrationType).</summary>
        public static string SecureRegistrationType => NativeSettings.Get("Ocp1.SecureRegistrationType");

        /// <summary>DNS-SD type of devices reached without security (setting Ocp1.InsecureRegistrationType).</summary>
        public static string InsecureRegistrationType => NativeSettings.Get("Ocp1.InsecureRegistrationType");

        private void OcaOn1NetworkRelease_Wrapper() { }
    }
}

namespace Oca.Ocp1.Events
{
    using Oca.Ocf;
    using Oca.Occ.DataTypes.Framework;
    using Stubs.Native;
    public partial class Ocp1NetworkEventHandler
    {
        private bool m_bDisposed;

        private void OcaOcp1NetworkEventHandlerRelease_Wrapper() { }
    }
}

namespace Ocp1Library
{
    using Oca.Ocf;
    using Oca.Occ.DataTypes.Framework;
    using Stubs.Native;
    /// <summary>The host's OCP.1 network: no UDP notification socket in the stand-in (port 0, open fails).</summary>
    internal static unsafe class Ocp1NetworkAccess
    {
        public static ushort Get_UdpNotificationSocketPort(global::Ocp1Network* p) => 0;
        public static ushort Get_SecureListenSocketPort(global::Ocp1Network* p) => 0;
        public static ushort Get_InsecureListenSocketPort(global::Ocp1Network* p) => 0;
    }

    internal static unsafe class OcaOcp1Network_OpenUdpNotificationSocketAccess
    {
        public static bool Call(global::Ocp1Network* p, ushort port) => false;
    }

    internal static unsafe class OcaOcp1Network_CloseUdpNotificationSocketAccess
    {
        public static bool Call(global::Ocp1Network* p) => true;
    }

    internal static unsafe class OcaOcp1Network_JoinUdpNotificationMulticastGroupAccess
    {
        public static bool Call(global::Ocp1Network* p, global::Ocp1NetworkAddress* address) => false;
    }

    internal static unsafe class OcaOcp1Network_LeaveUdpNotificationMulticastGroupAccess
    {
        public static bool Call(global::Ocp1Network* p, global::Ocp1NetworkAddress* address) => false;
    }

    internal static unsafe class OcaOcp1Network_IsSessionIDValidAccess
    {
        public static bool Call(global::Ocp1Network* p, ushort sessionID) => OcaCommandHandlerController.Instance.IsSessionIDValid(sessionID);
    }
}
