namespace Ixdalin.Omneo.DataTypes.Network
{
    /// <summary>
    /// The members of OmneoNetworkAddress that no copy holds.
    /// </summary>
    public sealed partial class OmneoNetworkAddress
    {
        private unsafe global::Natives.OmneoNetworkAddress* m_native;

        /// <summary>
        /// Wraps a copy of a native address, so this object owns its own native storage.
        /// </summary>
        private unsafe OmneoNetworkAddress(global::Natives.OmneoNetworkAddress* value)
        {
            m_native = Module1.OmneoNetworkAddressConstruct((global::Natives.OmneoNetworkAddress*)Module1.@new(32ul), value);
        }

        ~OmneoNetworkAddress()
        {
            Dispose(false);
        }

        public unsafe Oca.Occ.DataTypes.OcaString Host
        {
            get
            {
                var returnValue = NativeModule.GetString(m_native->m_host);
                System.GC.KeepAlive(this);
                return returnValue;
            }
        }

        public override string NetworkHost
        {
            get { return Host.Value; }
        }

        public override ushort NetworkPort
        {
            get { return (ushort)Port; }
        }

        /// <summary>
        /// The native address as the native OCA network address it begins with.
        /// </summary>
        private unsafe global::OcaNetworkAddress* Native
        {
            get { return (global::OcaNetworkAddress*)m_native; }
        }

        private unsafe void NativeDispose()
        {
            if (m_native != null)
            {
                Module1.OmneoNetworkAddressDestroy(m_native);
                Module1.delete(m_native, 32ul);
                m_native = null;
            }
        }
    }
}
