using System.Collections.ObjectModel;

namespace Ixdalin.Omneo.HostInterface.Windows
{
    /// <summary>
    /// Windows factory: the native pointer, the platform event IDs and the native release that no copy holds
    /// </summary>
    public partial class OmneoHostInterfaceWindowsFactory
    {
        private unsafe global::OmneoHostInterfaceWindowsFactory* m_native;

        public override ReadOnlyCollection<int> ArniPlatformEventIDs
        {
            get { return new ReadOnlyCollection<int>(Module1.ArniPlatformEventIDs()); }
        }

        public override ReadOnlyCollection<int> BridgePlatformEventIDs
        {
            get { return new ReadOnlyCollection<int>(Module1.BridgePlatformEventIDs()); }
        }

        public override ReadOnlyCollection<int> DanteNodePlatformEventIDs
        {
            get { return new ReadOnlyCollection<int>(Module1.DanteNodePlatformEventIDs()); }
        }

        public override ReadOnlyCollection<int> NeighborDiscoveryPlatformEventIDs
        {
            get { return new ReadOnlyCollection<int>(Module1.NeighborDiscoveryPlatformEventIDs()); }
        }

        /// <summary>
        /// The Windows factory begins with the native base factory.
        /// </summary>
        protected override unsafe global::OmneoHostInterfaceFactory* Native
        {
            get { return (global::OmneoHostInterfaceFactory*)this.m_native; }
        }

        /// <summary>
        /// Releases the native factory once; the pointer is cleared so a second call does nothing.
        /// </summary>
        private unsafe void ReleaseNative()
        {
            if (this.m_native != null)
            {
                Module1.delete((void*)this.m_native);
                this.m_native = null;
            }
        }
    }
}
