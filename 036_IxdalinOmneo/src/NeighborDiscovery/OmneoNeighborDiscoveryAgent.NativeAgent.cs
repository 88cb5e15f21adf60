namespace Ixdalin.Omneo.NeighborDiscovery
{
    /// <summary>
    /// The members of OmneoNeighborDiscoveryAgent that no copy holds.
    /// </summary>
    public partial class OmneoNeighborDiscoveryAgent
    {
        private bool m_bDisposed;

        /// <summary>
        /// The native agent; it is the native object of this OCA object.
        /// </summary>
        private unsafe global::Natives.OmneoNeighborDiscoveryAgent* m_native
        {
            get { return (global::Natives.OmneoNeighborDiscoveryAgent*)this.Native; }
            set { this.Native = (System.IntPtr)value; }
        }

        private unsafe void NativeDispose()
        {
            if (m_native != null)
            {
                Module1.delete(m_native, 192ul);
                m_native = null;
            }
        }
    }
}
