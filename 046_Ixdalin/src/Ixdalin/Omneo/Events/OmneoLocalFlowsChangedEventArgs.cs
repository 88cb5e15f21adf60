/*
 * Carries a property-change notification whose payload is the map of local flows, keyed by a
 * 16-bit value. The session, context, emitter and change type are held by the base event args.
 */
namespace Ixdalin.Omneo.Events {
    using Ixdalin.Omneo.DataTypes.Network;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.DataTypes.EventSubscription;
    using Oca.Occ.Proxies.Events;
    using System.Collections.Generic;

    public partial class OmneoLocalFlowsChangedEventArgs : PropertyChangedEventArgs {
        
        public System.Collections.Generic.IDictionary<Oca.Occ.DataTypes.OcaUint16, Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteLocalFlow> LocalFlows {
            get {
                return this.m_LocalFlows;
            }
        }
        
        internal OmneoLocalFlowsChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, System.Collections.Generic.IDictionary<Oca.Occ.DataTypes.OcaUint16, Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteLocalFlow> flows, OcaPropertyChangeType changeType) : 
                base(sessionID, context, emitterONo, changeType) {
            // Only the reference is stored, so handlers see the caller's dictionary and any later
            // change made to it, not a snapshot.
            this.m_LocalFlows = flows;
        }
    }
}
