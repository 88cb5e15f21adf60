namespace Ixdalin.Omneo.NeighborDiscovery.Events
{
    using Oca.Occ.DataTypes.EventSubscription;
    using Oca.Occ.DataTypes.Framework;

    /// <summary>
    /// Event data of a change of the neighbour table's overflow flag (no copy holds it)
    /// </summary>
    public class OmneoIsOverflowChangedEventArgs : Oca.Occ.Proxies.Events.PropertyChangedEventArgs
    {
        private readonly bool m_isOverflow;

        /// <summary>
        /// True if the neighbour table overflowed
        /// </summary>
        public bool IsOverflow
        {
            get { return m_isOverflow; }
        }

        internal OmneoIsOverflowChangedEventArgs(OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, OcaONo emitterONo, bool isOverflow, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            m_isOverflow = isOverflow;
        }
    }

    /// <summary>
    /// The members of OmneoNeighborDiscoveryAgentEventHandler that no copy holds: the conversion of each native
    /// notification into its event data, and the native release.
    /// </summary>
    public partial class OmneoNeighborDiscoveryAgentEventHandler
    {
        private bool m_bDisposed;

        internal unsafe void OnNeighborsChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, global::Natives.OmneoNeighborsChangedEventData* neighbors, OcaPropertyChangeType changeType)
        {
            raise_NeighborsChanged(this, new OmneoNeighborsChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo,
                new Ixdalin.Omneo.DataTypes.NeighborDiscovery.OmneoNeighborsChangedEventData(), changeType));
        }

        internal unsafe void OnLocalPortsChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, global::NativeLocalPortList* localPorts, OcaPropertyChangeType changeType)
        {
            raise_LocalPortsChanged(this, new OmneoLocalPortsChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo,
                Oca.Occ.DataTypes.NativeLocalPortListConverter.ConvertNativeToManaged(localPorts), changeType));
        }

        internal unsafe void OnIsOverflowChanged(ushort sessionID, global::OcaBlob* context, uint emitterONo, bool isOverflow, OcaPropertyChangeType changeType)
        {
            raise_IsOverflowChanged(this, new OmneoIsOverflowChangedEventArgs(sessionID, NativeModule.ToManagedBlob(context), emitterONo, isOverflow, changeType));
        }

        /// <summary>
        /// Releases the native part of the handler; this handler holds none.
        /// </summary>
        private void NativeDispose()
        {
        }
    }
}
