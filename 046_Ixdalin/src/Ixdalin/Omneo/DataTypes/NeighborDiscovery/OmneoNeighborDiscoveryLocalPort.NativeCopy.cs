namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    /// <summary>
    /// The members of OmneoNeighborDiscoveryLocalPort that no copy holds.
    /// </summary>
    public sealed partial class OmneoNeighborDiscoveryLocalPort
    {
        /// <summary>
        /// Wraps a copy of a native local port, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoNeighborDiscoveryLocalPort(global::Natives.OmneoNeighborDiscoveryLocalPort* value)
        {
            m_native = (global::Natives.OmneoNeighborDiscoveryLocalPort*)global::Module1.@new(80u);
            m_native = global::Module1.ConstructLocalPort(m_native, &value->m_localPort, value->m_portIndex, value->m_portDescription);
        }

        ~OmneoNeighborDiscoveryLocalPort()
        {
            Dispose(false);
        }

        public unsafe Oca.Occ.DataTypes.OcaString PortDescription
        {
            get
            {
                var result = NativeModule.GetString(m_native->m_portDescription);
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
                global::Module1.DestroyLocalPort(m_native);
                global::Module1.delete(m_native);
                m_native = null;
            }
        }
    }
}
