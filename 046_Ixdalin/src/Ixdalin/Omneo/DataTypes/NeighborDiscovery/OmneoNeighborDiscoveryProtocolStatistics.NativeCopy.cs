namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    /// <summary>
    /// The members of OmneoNeighborDiscoveryProtocolStatistics that no copy holds.
    /// </summary>
    public sealed partial class OmneoNeighborDiscoveryProtocolStatistics
    {
        /// <summary>
        /// Wraps a copy of native protocol statistics, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoNeighborDiscoveryProtocolStatistics(global::Natives.OmneoNeighborDiscoveryProtocolStatistics* value)
        {
            m_native = (global::Natives.OmneoNeighborDiscoveryProtocolStatistics*)global::Module1.@new(32u);
            m_native = global::Module1.ConstructProtocolStatistics(m_native, value->m_transmitted, value->m_received, value->m_discarded, value->m_unrecognized, value->m_agedout, value->m_inserted, value->m_deleted);
        }

        ~OmneoNeighborDiscoveryProtocolStatistics()
        {
            Dispose(false);
        }

        /// <summary>
        /// Releases the native record once.
        /// </summary>
        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                global::Module1.delete(m_native);
                m_native = null;
            }
        }
    }
}
