using Ixdalin.Omneo.HostInterface;

namespace Ixdalin.Omneo.HostInterface.Interfaces
{
    /// <summary>
    /// Platform specific factory behind the host interface
    /// </summary>
    public abstract class OmneoHostInterfaceFactory
    {
        /// <summary>
        /// Platform ARNI event IDs
        /// </summary>
        unsafe public abstract System.Collections.ObjectModel.ReadOnlyCollection<int> ArniPlatformEventIDs
        {
            // Each list names the event IDs this platform handles for one event group.
            get;
        }

        /// <summary>
        /// Platform Bridge event IDs
        /// </summary>
        unsafe public abstract System.Collections.ObjectModel.ReadOnlyCollection<int> BridgePlatformEventIDs
        {
            get;
        }

        /// <summary>
        /// Platform DanteNode event IDs
        /// </summary>
        unsafe public abstract System.Collections.ObjectModel.ReadOnlyCollection<int> DanteNodePlatformEventIDs
        {
            get;
        }

        /// <summary>
        /// Platform neighbour discovery event IDs
        /// </summary>
        unsafe public abstract System.Collections.ObjectModel.ReadOnlyCollection<int> NeighborDiscoveryPlatformEventIDs
        {
            get;
        }

        /// <summary>
        /// Number of connected controllers
        /// </summary>
        public abstract ushort NumberOfConnectedControllers { get; set; }

        /// <summary>
        /// Protected so only platform subclasses can create a factory.
        /// </summary>
        protected OmneoHostInterfaceFactory()
        {
        }

        /// <summary>
        /// Handle an Omneo ARNI event
        /// </summary>
        /// <param name="eventID">Event ID</param>
        /// <param name="eventData">Event data</param>
        unsafe public abstract void HandleArniEvent(void* eventHandler, int eventID, byte* eventData);

        /// <summary>
        /// Handle an Omneo bridge event
        /// </summary>
        /// <param name="eventID">Event ID</param>
        /// <param name="eventData">Event data</param>
        unsafe public abstract void HandleBridgeEvent(void* eventHandler, int eventID, byte* eventData);

        /// <summary>
        /// Handle an Omneo DanteNode event
        /// </summary>
        /// <param name="eventID">Event ID</param>
        /// <param name="eventData">Event data</param>
        unsafe public abstract void HandleDanteNodeEvent(void* eventHandler, int eventID, byte* eventData);

        /// <summary>
        /// Handle an Omneo neighbour discovery event
        /// </summary>
        /// <param name="eventID">Event ID</param>
        /// <param name="eventData">Event data</param>
        unsafe public abstract void HandleNeighborDiscoveryEvent(void* eventHandler, int eventID, byte* eventData);

        /// <summary>
        /// Generates an AES key of the specified size
        /// </summary>
        /// <returns>
        /// TRUE if key successfully generated, FALSE otherwise
        /// </returns>
        unsafe public abstract bool GenerateAesKey(byte keySize, byte* key);

        /// <summary>
        /// Is the network healthy?
        /// </summary>
        /// <returns>
        /// TRUE if healthy, FALSE if not
        /// </returns>
        public abstract bool NetworkHealthy { get; }

        /// <summary>
        /// Releases the native factory
        /// </summary>
        public abstract void Dispose();

        /// <summary>
        /// Each subclass supplies the native factory it wraps.
        /// </summary>
        unsafe protected abstract global::OmneoHostInterfaceFactory* Native { get; }

        /// <summary>
        /// Hands the native factory pointer to interop code.
        /// </summary>
        internal unsafe global::OmneoHostInterfaceFactory* op_Implicit()
        {
            return this.Native;
        }
    }
}
