/*
 * Carries the payload of a DNS information change event as three OcaBoolean flags:
 * DnsServerEnabled, NamedRunning and DnsextdRunning. The session, context and emitter object
 * number are held by OcaEventArgs.
 */
namespace Ixdalin.Omneo.Events
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoDnsInformationChangedEventArgs: Oca.Occ.Proxies.Events.OcaEventArgs
{


	private Oca.Occ.DataTypes.OcaBoolean m_dnsServerEnabled;
	private Oca.Occ.DataTypes.OcaBoolean m_namedRunning;
	private Oca.Occ.DataTypes.OcaBoolean m_dnsextdRunning;

	public Oca.Occ.DataTypes.OcaBoolean DnsServerEnabled
	{
		get
		{
			return m_dnsServerEnabled;
		}
	}

	public Oca.Occ.DataTypes.OcaBoolean NamedRunning
	{
		get
		{
			return m_namedRunning;
		}
	}

	public Oca.Occ.DataTypes.OcaBoolean DnsextdRunning
	{
		get
		{
			return m_dnsextdRunning;
		}
	}


	/// <summary>
	/// Internal, so only this assembly creates the event; the enabled argument becomes
	/// DnsServerEnabled.
	/// </summary>
	internal OmneoDnsInformationChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Oca.Occ.DataTypes.OcaBoolean enabled, Oca.Occ.DataTypes.OcaBoolean namedRunning, Oca.Occ.DataTypes.OcaBoolean dnsextdRunning)
		:base(sessionID, context, emitterONo)
	{
		m_dnsServerEnabled = enabled;
		m_namedRunning = namedRunning;
		m_dnsextdRunning = dnsextdRunning;
	}



}
}
