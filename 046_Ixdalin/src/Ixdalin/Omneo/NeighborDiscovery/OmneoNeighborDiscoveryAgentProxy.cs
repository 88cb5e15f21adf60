using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework.DataModel;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Dispatching;
using Oca.Occ.Proxies.OcaSession;
using Oca.Occ.Proxies.Agents;
using Oca.Occ.Diagnostics;

namespace Ixdalin.Omneo.NeighborDiscovery
{
    /// <summary> A proxy to a remote OmneoNeighborDiscoveryAgent.
    /// Provides remote services of OmneoNeighborDiscoveryAgent to local objects.
    ///  </summary>
    public class OmneoNeighborDiscoveryAgentProxy : OcaAgentProxy
    {
        /// <summary> Constructor.
        ///
        /// </summary>
        public OmneoNeighborDiscoveryAgentProxy(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.Framework.OcaONo targetONo)
            : base(sessionID, targetONo)
        {
        }
    }
}
