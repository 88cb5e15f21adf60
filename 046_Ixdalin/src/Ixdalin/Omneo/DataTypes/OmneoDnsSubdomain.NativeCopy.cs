namespace Ixdalin.Omneo.DataTypes
{
    using Oca.Occ.DataTypes;

    /// <summary>
    /// The members of OmneoDnsSubdomain that no copy holds.
    /// </summary>
    public sealed partial class OmneoDnsSubdomain
    {
        /// <summary>
        /// Wraps a copy of a native subdomain record, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoDnsSubdomain(global::Natives.OmneoDnsSubdomain* value)
            : this(NativeModule.GetString(value->m_ipAddress), NativeModule.GetString(value->m_subdomain))
        {
        }

        ~OmneoDnsSubdomain()
        {
            Dispose(false);
        }

        public unsafe OcaString IpAddress
        {
            get
            {
                OcaString result = NativeModule.GetString(m_native->m_ipAddress);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        public unsafe OcaString Subdomain
        {
            get
            {
                OcaString result = NativeModule.GetString(m_native->m_subdomain);
                System.GC.KeepAlive(this);
                return result;
            }
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                global::Module1.DestroyDnsSubdomain(m_native);
                global::Module1.delete(m_native);
                m_native = null;
            }
        }
    }
}
