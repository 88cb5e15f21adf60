/*
 * Event data for a manually added receive flow. The constructor keeps the flow object it is given,
 * and AddedFlow returns that same instance.
 */
namespace Ixdalin.Omneo.Events {
    using Ixdalin.Omneo.DataTypes.Network;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.Proxies.Events;
    
    
    public partial class OmneoManualRxFlowAddedEventArgs : OcaEventArgs {
        
        public Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow AddedFlow {
            get {
                return this.m_addedFlow;
            }
        }
        
        internal OmneoManualRxFlowAddedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Ixdalin.Omneo.DataTypes.Network.OmneoNetworkDanteFlow addedFlow) : 
                base(sessionID, context, emitterONo) {
            // No copy is made, so handlers read through the same native-backed wrapper that was
            // passed in.
            this.m_addedFlow = addedFlow;
        }
    }
}
