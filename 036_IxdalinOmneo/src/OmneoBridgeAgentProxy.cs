/*
 * Exposes EndSetRemoteBridges, which passes the session ID and an OcaUint32 handle to Module1.nzm
 * and returns its status.
 */
namespace Ixdalin.Omneo
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoBridgeAgentProxy: Oca.Occ.Proxies.Agents.OcaAgentProxy
{


	public Oca.Occ.DataTypes.Framework.OcaStatus EndSetRemoteBridges(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nzm((ushort)base.SessionID, (uint)handle);
	}





}
}
