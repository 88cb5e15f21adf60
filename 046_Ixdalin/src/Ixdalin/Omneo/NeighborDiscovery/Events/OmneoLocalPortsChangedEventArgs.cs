/*
 * Carries the new list of local ports in a property-change notification. The session, context,
 * emitter object number and change type go to PropertyChangedEventArgs, and the ports are kept as
 * given for the LocalPorts property.
 */
using System.Collections.ObjectModel;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Framework.DataModel;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Events;
using Oca.Occ.Proxies.OcaSession;
using Oca.Occ.Diagnostics;
using Oca.Occ.Exceptions;

using Ixdalin.Omneo.DataTypes.NeighborDiscovery;

namespace Ixdalin.Omneo.NeighborDiscovery.Events
{
    /// <summary> Contains information about the OmneoLocalPortsChanged event. </summary>
    public class OmneoLocalPortsChangedEventArgs : PropertyChangedEventArgs
    {
        /// <summary>
        /// Stored exactly as passed in. The constructor neither copies it nor checks it for null,
        /// so LocalPorts returns whatever the caller supplied, null included.
        /// </summary>
        private ReadOnlyCollection<OmneoNeighborDiscoveryLocalPort> m_localPorts;    // the changed information

        /// <summary> The changed list of ports. 
        /// <value> LocalPorts </value>
        /// </summary>
        public ReadOnlyCollection<OmneoNeighborDiscoveryLocalPort> LocalPorts
        {
            get
            {
                return m_localPorts;
            }
        }

        internal OmneoLocalPortsChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, ReadOnlyCollection<OmneoNeighborDiscoveryLocalPort> localPorts, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            m_localPorts = localPorts;
        }
    }
}
