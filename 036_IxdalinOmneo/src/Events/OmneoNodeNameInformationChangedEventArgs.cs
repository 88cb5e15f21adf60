/*
 * Carries the payload of a node name information change event: node name, DNS server, DNS zone and
 * IP address as OcaString values. The internal constructor sets them once and get-only properties
 * expose them. The session, context blob and emitter object number are passed to OcaEventArgs.
 */
namespace Ixdalin.Omneo.Events
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoNodeNameInformationChangedEventArgs: Oca.Occ.Proxies.Events.OcaEventArgs
{


	private Oca.Occ.DataTypes.OcaString m_nodeName;
	private Oca.Occ.DataTypes.OcaString m_dnsServer;
	private Oca.Occ.DataTypes.OcaString m_dnsZone;
	private Oca.Occ.DataTypes.OcaString m_ipAddress;

	public Oca.Occ.DataTypes.OcaString NodeName
	{
		get
		{
			return m_nodeName;
		}
	}

	public Oca.Occ.DataTypes.OcaString DnsServer
	{
		get
		{
			return m_dnsServer;
		}
	}

	public Oca.Occ.DataTypes.OcaString DnsZone
	{
		get
		{
			return m_dnsZone;
		}
	}

	public Oca.Occ.DataTypes.OcaString IpAddress
	{
		get
		{
			return m_ipAddress;
		}
	}


	/// <summary>
	/// Arguments map one-to-one onto the four fields in the order given, with no validation.
	/// </summary>
	internal OmneoNodeNameInformationChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Oca.Occ.DataTypes.OcaString nodeName, Oca.Occ.DataTypes.OcaString dnsServer, Oca.Occ.DataTypes.OcaString dnsZone, Oca.Occ.DataTypes.OcaString ipAddress)
		:base(sessionID, context, emitterONo)
	{
		m_nodeName = nodeName;
		m_dnsServer = dnsServer;
		m_dnsZone = dnsZone;
		m_ipAddress = ipAddress;
	}



}
}
