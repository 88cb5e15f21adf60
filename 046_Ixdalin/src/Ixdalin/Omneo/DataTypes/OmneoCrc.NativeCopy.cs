namespace Ixdalin.Omneo.DataTypes
{
    using Oca.Occ.DataTypes;

    /// <summary>
    /// The members of OmneoCrc that no copy holds: the wrapping constructor, the finalizer and the native release.
    /// </summary>
    public sealed partial class OmneoCrc
    {
        /// <summary>
        /// Wraps a copy of a native CRC, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoCrc(global::Natives.OmneoCrc* value)
            : this((OcaUint32)NativeModule.GetOmneoCrcValue(value))
        {
        }

        ~OmneoCrc()
        {
            Dispose(false);
        }

        private unsafe void ReleaseNative()
        {
            if (m_native != null)
            {
                NativeModule.delete(m_native);
                m_native = null;
            }
        }
    }
}
