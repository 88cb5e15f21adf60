namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    /// <summary>
    /// Neighbour discovery protocol (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoNeighborDiscoveryProtocolType : byte
    {
    }

    /// <summary>
    /// The members of OmneoNeighborDiscoveryRemotePort that no copy holds.
    /// </summary>
    public sealed partial class OmneoNeighborDiscoveryRemotePort
    {
        /// <summary>
        /// Wraps a copy of a native remote port, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoNeighborDiscoveryRemotePort(global::Natives.OmneoNeighborDiscoveryRemotePort* value)
        {
            m_native = (global::Natives.OmneoNeighborDiscoveryRemotePort*)global::Module1.@new(240u);
            m_native = global::Module1.ConstructRemotePort(m_native, value->m_secondsKnown, value->m_protocolType, &value->m_localPortID, &value->m_remoteChassisID, &value->m_remotePortID,
                value->m_remoteSystemName, value->m_remoteSystemDescription, value->m_remoteSystemManagementIP);
        }

        ~OmneoNeighborDiscoveryRemotePort()
        {
            Dispose(false);
        }

        public unsafe Oca.Occ.DataTypes.OcaString RemoteSystemName
        {
            get
            {
                var result = NativeModule.GetString(m_native->m_remoteSystemName);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        public unsafe Oca.Occ.DataTypes.OcaString RemoteSystemDescription
        {
            get
            {
                var result = NativeModule.GetString(m_native->m_remoteSystemDescription);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        public unsafe Oca.Occ.DataTypes.OcaString RemoteSystemManagementIP
        {
            get
            {
                var result = NativeModule.GetString(m_native->m_remoteSystemManagementIP);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        /// <summary>
        /// Releases the native record once.
        /// </summary>
        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                global::Module1.DestroyRemotePort(m_native);
                global::Module1.delete(m_native);
                m_native = null;
            }
        }
    }
}
