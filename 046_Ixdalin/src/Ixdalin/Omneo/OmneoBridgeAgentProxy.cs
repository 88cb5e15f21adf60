/*
 * Wraps one bridge agent call: EndSetRemoteBridges sends the session ID and handle to native code
 * and returns its status byte as an OcaStatus.
 */
namespace Ixdalin.Omneo
{
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
    using Oca.Occ.Proxies.Agents;

    public class OmneoBridgeAgentProxy : OcaAgentProxy
    {
        public OmneoBridgeAgentProxy(OcaSessionID sessionID, OcaONo targetONo)
            : base(sessionID, targetONo)
        {
        }

         
        public OcaStatus EndSetRemoteBridges(OcaUint32 handle)
        {
            return (OcaStatus) ((byte) NativeMethods.BridgeEndSetRemoteBridges(((ushort) base.SessionID), ((uint) handle)));             
        }
    }
}
