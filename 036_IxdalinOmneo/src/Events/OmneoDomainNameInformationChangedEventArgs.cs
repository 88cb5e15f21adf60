/*
 * Carries the payload of a domain name information change event: the ARNI device type plus node
 * name, subdomain name, DNS server, IP address and subnet mask as OcaString values. The internal
 * constructor stores them once and get-only properties expose them. The session ID, context blob
 * and emitter object number go to OcaEventArgs.
 */
namespace Ixdalin.Omneo.Events
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoDomainNameInformationChangedEventArgs: Oca.Occ.Proxies.Events.OcaEventArgs
{


	private Ixdalin.Omneo.DataTypes.OmneoArniDeviceType m_deviceType;
	private Oca.Occ.DataTypes.OcaString m_nodeName;
	private Oca.Occ.DataTypes.OcaString m_subDomainName;
	private Oca.Occ.DataTypes.OcaString m_dnsServer;
	private Oca.Occ.DataTypes.OcaString m_ipAddress;
	private Oca.Occ.DataTypes.OcaString m_subnetMask;

	public Ixdalin.Omneo.DataTypes.OmneoArniDeviceType DeviceType
	{
		get
		{
			return m_deviceType;
		}
	}

	public Oca.Occ.DataTypes.OcaString NodeName
	{
		get
		{
			return m_nodeName;
		}
	}

	public Oca.Occ.DataTypes.OcaString SubDomainName
	{
		get
		{
			return m_subDomainName;
		}
	}

	public Oca.Occ.DataTypes.OcaString DnsServer
	{
		get
		{
			return m_dnsServer;
		}
	}

	public Oca.Occ.DataTypes.OcaString IpAddress
	{
		get
		{
			return m_ipAddress;
		}
	}

	public Oca.Occ.DataTypes.OcaString SubnetMask
	{
		get
		{
			return m_subnetMask;
		}
	}


	/// <summary>
	/// Each argument is stored exactly as given, with no validation, so the properties return
	/// whatever the raiser passed.
	/// </summary>
	internal OmneoDomainNameInformationChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Ixdalin.Omneo.DataTypes.OmneoArniDeviceType deviceType, Oca.Occ.DataTypes.OcaString nodeName, Oca.Occ.DataTypes.OcaString subDomainName, Oca.Occ.DataTypes.OcaString dnsServer, Oca.Occ.DataTypes.OcaString ipAddress, Oca.Occ.DataTypes.OcaString subnetMask)
		:base(sessionID, context, emitterONo)
	{
		m_deviceType = deviceType;
		m_nodeName = nodeName;
		m_subDomainName = subDomainName;
		m_dnsServer = dnsServer;
		m_ipAddress = ipAddress;
		m_subnetMask = subnetMask;
	}



}
}
