/*
 * Carries a DNS utilization reading as an OcaUint32, with the session, context and emitter object
 * number handed to OcaEventArgs. The constructor is internal, so only this assembly creates it.
 */
namespace Ixdalin.Omneo.Events
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoDnsUtilizationEventArgs: Oca.Occ.Proxies.Events.OcaEventArgs
{


	private Oca.Occ.DataTypes.OcaUint32 m_dnsUtilization;

	public Oca.Occ.DataTypes.OcaUint32 DnsUtilization
	{
		get
		{
			return m_dnsUtilization;
		}
	}


	internal OmneoDnsUtilizationEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Oca.Occ.DataTypes.OcaUint32 dnsUtilization)
		:base(sessionID, context, emitterONo)
	{
		m_dnsUtilization = dnsUtilization;
	}



}
}
