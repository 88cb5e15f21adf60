namespace Ixdalin.Omneo.DataTypes.NeighborDiscovery
{
    using Oca.Occ.DataTypes;

    /// <summary>
    /// LLDP chassis id subtype (no copy lists its members; the native value passes through)
    /// </summary>
    public enum OmneoNeighborDiscoveryChassisIdSubType : byte
    {
    }

    /// <summary>
    /// The members of OmneoNeighborDiscoveryChassisId that no copy holds.
    /// </summary>
    public sealed partial class OmneoNeighborDiscoveryChassisId
    {
        /// <summary>
        /// Wraps a copy of a native chassis id, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoNeighborDiscoveryChassisId(global::Natives.OmneoNeighborDiscoveryChassisId* value)
            : this((OmneoNeighborDiscoveryChassisIdSubType)value->m_chassis_id_subtype, NativeModule.GetString(value->m_chassis_id))
        {
        }

        ~OmneoNeighborDiscoveryChassisId()
        {
            Dispose(false);
        }

        public OcaString ChassisId
        {
            get
            {
                unsafe
                {
                    OcaString retVal = NativeModule.GetString(m_native->m_chassis_id);
                    System.GC.KeepAlive(this);
                    return retVal;
                }
            }
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                NativeModule.FreeString(m_native->m_chassis_id);
                NativeModule.delete(m_native);
                m_native = null;
            }
        }
    }
}
