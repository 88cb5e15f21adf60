/*
 * Carries changed neighbor data in a property-change notification. The session, context, emitter
 * object number and change type go to PropertyChangedEventArgs, and the neighbor data is kept for
 * the Neighbors property.
 */
using System;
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
    /// <summary> Contains information about the OmneoNeighborsChanged event. </summary>
    public class OmneoNeighborsChangedEventArgs : PropertyChangedEventArgs
    {
        private OmneoNeighborsChangedEventData m_neighbors;    // the changed information

        /// <summary> The changed neighbor information. 
        /// <value> Neighbors </value>
        /// </summary>
        public OmneoNeighborsChangedEventData Neighbors
        {
            get
            {
                return m_neighbors;
            }
        }

        internal OmneoNeighborsChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, OmneoNeighborsChangedEventData neighbors, OcaPropertyChangeType changeType)
            : base(sessionID, context, emitterONo, changeType)
        {
            // The field is assigned before the null check below. A null argument still ends in
            // ArgumentNullException, so the constructor returns no instance with a null Neighbors.
            m_neighbors = neighbors;

            if ((object)neighbors == null)
                throw new ArgumentNullException("neighbors");
        }
    }
}
