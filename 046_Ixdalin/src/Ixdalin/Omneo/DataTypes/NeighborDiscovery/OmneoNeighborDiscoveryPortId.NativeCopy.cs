namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    using Oca.Occ.DataTypes;

    /// <summary>
    /// LLDP port id subtype (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoNeighborDiscoveryPortIdSubType : byte
    {
    }

    /// <summary>
    /// The members of OmneoNeighborDiscoveryPortId that no copy holds.
    /// </summary>
    public sealed partial class OmneoNeighborDiscoveryPortId
    {
        /// <summary>
        /// Wraps a copy of a native port id, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoNeighborDiscoveryPortId(global::Natives.OmneoNeighborDiscoveryPortId* value)
            : this((OmneoNeighborDiscoveryPortIdSubType)value->m_port_id_subtype, NativeModule.GetString(value->m_port_id))
        {
        }

        ~OmneoNeighborDiscoveryPortId()
        {
            Dispose(false);
        }

        public OcaString PortId
        {
            get
            {
                unsafe
                {
                    OcaString retVal = NativeModule.GetString(m_native->m_port_id);
                    System.GC.KeepAlive(this);
                    return retVal;
                }
            }
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                NativeModule.FreeString(m_native->m_port_id);
                NativeModule.delete(m_native);
                m_native = null;
            }
        }
    }
}
