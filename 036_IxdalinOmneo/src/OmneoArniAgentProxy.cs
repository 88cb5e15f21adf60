/*
 * Exposes ARNI agent operations as calls into native Module1 functions, each keyed by the proxy's
 * session ID from OcaAgentProxy converted to ushort. The Configure methods cover general settings,
 * DHCP, IGMP, DNS, CARP and the diagnostics view, and ResetToDefault performs a reset; each
 * returns the native call's result as an OcaStatus. Every one has an End counterpart that passes
 * an OcaUint32 handle with the same session ID. String arguments are null-checked first, passed as
 * native OcaString pointers, and kept alive until the native call returns.
 */
namespace Ixdalin.Omneo
{
using System;
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoArniAgentProxy: Oca.Occ.Proxies.Agents.OcaAgentProxy
{


	/// <summary>
	/// All seven OcaString parameters are checked in parameter order before any native call.
	/// Module1.nws therefore runs only when none of them is null, and the exception names the first
	/// null one.
	/// </summary>
	public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ConfigureGeneral(Ixdalin.Omneo.DataTypes.OmneoArniDeviceType deviceType, Oca.Occ.DataTypes.OcaString deviceName, Oca.Occ.DataTypes.OcaString ipAddress, Oca.Occ.DataTypes.OcaString subNetMask, Oca.Occ.DataTypes.OcaString defaultGateway, Oca.Occ.DataTypes.OcaString primaryDnsServer, Oca.Occ.DataTypes.OcaString secondaryDnsServer, Oca.Occ.DataTypes.OcaString dnsDomainName)
	{
		

		if (null == (object)deviceName)
		{
			throw new ArgumentNullException("deviceName");
		}
		if (null == (object)ipAddress)
		{
			throw new ArgumentNullException("ipAddress");
		}
		if (null == (object)subNetMask)
		{
			throw new ArgumentNullException("subNetMask");
		}
		if (null == (object)defaultGateway)
		{
			throw new ArgumentNullException("defaultGateway");
		}
		if (null == (object)primaryDnsServer)
		{
			throw new ArgumentNullException("primaryDnsServer");
		}
		if (null == (object)secondaryDnsServer)
		{
			throw new ArgumentNullException("secondaryDnsServer");
		}
		if (null == (object)dnsDomainName)
		{
			throw new ArgumentNullException("dnsDomainName");
		}

		// Module1.nws receives the session ID as ushort, deviceType cast to its native type and
		// each string as an OcaString pointer; its numeric result is cast to OcaStatus.
		Oca.Occ.DataTypes.Framework.OcaStatus retVal = (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nws((ushort)base.SessionID, (OmneoArniDeviceType)deviceType, (OcaString*)deviceName, (OcaString*)ipAddress, (OcaString*)subNetMask, (OcaString*)defaultGateway, (OcaString*)primaryDnsServer, (OcaString*)secondaryDnsServer, (OcaString*)dnsDomainName);

		
		// Only raw pointers went to nws, so these calls keep the managed wrappers reachable until
		// after it returns.
		GC.KeepAlive(deviceName);
		GC.KeepAlive(ipAddress);
		GC.KeepAlive(subNetMask);
		GC.KeepAlive(defaultGateway);
		GC.KeepAlive(primaryDnsServer);
		GC.KeepAlive(secondaryDnsServer);
		GC.KeepAlive(dnsDomainName);

		return retVal;
	}

	/// <summary>
	/// Passes the handle as a uint, together with the session ID, to Module1.nwu and returns its
	/// status without validating the handle.
	/// </summary>
	public Oca.Occ.DataTypes.Framework.OcaStatus EndConfigureGeneral(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nwu((ushort)base.SessionID, (uint)handle);
	}

	/// <summary>
	/// Follows the same pattern as ConfigureGeneral: the seven address strings are null-checked in
	/// order, enable is passed through unchecked, and the status from Module1.nwy is returned.
	/// </summary>
	public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ConfigureDhcp(Oca.Occ.DataTypes.OcaBoolean enable, Oca.Occ.DataTypes.OcaString peerAddress, Oca.Occ.DataTypes.OcaString dhcpSubnet, Oca.Occ.DataTypes.OcaString subNetMask, Oca.Occ.DataTypes.OcaString dnsServer, Oca.Occ.DataTypes.OcaString defaultGateway, Oca.Occ.DataTypes.OcaString rangeStart, Oca.Occ.DataTypes.OcaString rangeEnd)
	{
		

		if (null == (object)peerAddress)
		{
			throw new ArgumentNullException("peerAddress");
		}
		if (null == (object)dhcpSubnet)
		{
			throw new ArgumentNullException("dhcpSubnet");
		}
		if (null == (object)subNetMask)
		{
			throw new ArgumentNullException("subNetMask");
		}
		if (null == (object)dnsServer)
		{
			throw new ArgumentNullException("dnsServer");
		}
		if (null == (object)defaultGateway)
		{
			throw new ArgumentNullException("defaultGateway");
		}
		if (null == (object)rangeStart)
		{
			throw new ArgumentNullException("rangeStart");
		}
		if (null == (object)rangeEnd)
		{
			throw new ArgumentNullException("rangeEnd");
		}

		Oca.Occ.DataTypes.Framework.OcaStatus retVal = (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nwy((ushort)base.SessionID, enable, (OcaString*)peerAddress, (OcaString*)dhcpSubnet, (OcaString*)subNetMask, (OcaString*)dnsServer, (OcaString*)defaultGateway, (OcaString*)rangeStart, (OcaString*)rangeEnd);

		
		GC.KeepAlive(peerAddress);
		GC.KeepAlive(dhcpSubnet);
		GC.KeepAlive(subNetMask);
		GC.KeepAlive(dnsServer);
		GC.KeepAlive(defaultGateway);
		GC.KeepAlive(rangeStart);
		GC.KeepAlive(rangeEnd);

		return retVal;
	}

	public Oca.Occ.DataTypes.Framework.OcaStatus EndConfigureDhcp(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxa((ushort)base.SessionID, (uint)handle);
	}

	/// <summary>
	/// Takes no strings, so there is nothing to null-check or keep alive; version and
	/// repetitionRate are converted to ushort for Module1.nxe.
	/// </summary>
	public Oca.Occ.DataTypes.Framework.OcaStatus ConfigureIgmp(Oca.Occ.DataTypes.OcaBoolean state, Oca.Occ.DataTypes.OcaUint16 version, Oca.Occ.DataTypes.OcaUint16 repetitionRate)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxe((ushort)base.SessionID, state, (ushort)version, (ushort)repetitionRate);
	}

	public Oca.Occ.DataTypes.Framework.OcaStatus EndConfigureIgmp(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxg((ushort)base.SessionID, (uint)handle);
	}

	/// <summary>
	/// redundant is passed unchecked, while the five name and address strings are validated in
	/// order before Module1.nxn is called.
	/// </summary>
	public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ConfigureDns(Oca.Occ.DataTypes.OcaBoolean redundant, Oca.Occ.DataTypes.OcaString dnsDomainName, Oca.Occ.DataTypes.OcaString subnet, Oca.Occ.DataTypes.OcaString netmask, Oca.Occ.DataTypes.OcaString peerAddress, Oca.Occ.DataTypes.OcaString parentAddress)
	{
		

		if (null == (object)dnsDomainName)
		{
			throw new ArgumentNullException("dnsDomainName");
		}
		if (null == (object)subnet)
		{
			throw new ArgumentNullException("subnet");
		}
		if (null == (object)netmask)
		{
			throw new ArgumentNullException("netmask");
		}
		if (null == (object)peerAddress)
		{
			throw new ArgumentNullException("peerAddress");
		}
		if (null == (object)parentAddress)
		{
			throw new ArgumentNullException("parentAddress");
		}

		Oca.Occ.DataTypes.Framework.OcaStatus retVal = (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxn((ushort)base.SessionID, redundant, (OcaString*)dnsDomainName, (OcaString*)subnet, (OcaString*)netmask, (OcaString*)peerAddress, (OcaString*)parentAddress);

		
		GC.KeepAlive(dnsDomainName);
		GC.KeepAlive(subnet);
		GC.KeepAlive(netmask);
		GC.KeepAlive(peerAddress);
		GC.KeepAlive(parentAddress);

		return retVal;
	}

	public Oca.Occ.DataTypes.Framework.OcaStatus EndConfigureDns(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxp((ushort)base.SessionID, (uint)handle);
	}

	/// <summary>
	/// Only sharedIpAddress is null-checked; enabled and virtualHostId go to Module1.nxt directly,
	/// with virtualHostId converted to ushort.
	/// </summary>
	public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ConfigureCarp(Oca.Occ.DataTypes.OcaBoolean enabled, Oca.Occ.DataTypes.OcaUint16 virtualHostId, Oca.Occ.DataTypes.OcaString sharedIpAddress)
	{
		

		if (null == (object)sharedIpAddress)
		{
			throw new ArgumentNullException("sharedIpAddress");
		}

		Oca.Occ.DataTypes.Framework.OcaStatus retVal = (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxt((ushort)base.SessionID, enabled, (ushort)virtualHostId, (OcaString*)sharedIpAddress);

		
		GC.KeepAlive(sharedIpAddress);

		return retVal;
	}

	public Oca.Occ.DataTypes.Framework.OcaStatus EndConfigureCarp(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nxv((ushort)base.SessionID, (uint)handle);
	}

	/// <summary>
	/// Sends only the session ID; EndResetToDefault is the call that takes a handle.
	/// </summary>
	public Oca.Occ.DataTypes.Framework.OcaStatus ResetToDefault()
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nyc((ushort)base.SessionID);
	}

	public Oca.Occ.DataTypes.Framework.OcaStatus EndResetToDefault(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nye((ushort)base.SessionID, (uint)handle);
	}

	/// <summary>
	/// userName and passwordHash are forwarded unchanged to Module1.nyi as native strings; this
	/// method does no hashing itself.
	/// </summary>
	public unsafe Oca.Occ.DataTypes.Framework.OcaStatus ConfigureDiagnosticsView(Oca.Occ.DataTypes.OcaBoolean bEnable, Oca.Occ.DataTypes.OcaString userName, Oca.Occ.DataTypes.OcaString passwordHash)
	{
		

		if (null == (object)userName)
		{
			throw new ArgumentNullException("userName");
		}
		if (null == (object)passwordHash)
		{
			throw new ArgumentNullException("passwordHash");
		}

		Oca.Occ.DataTypes.Framework.OcaStatus retVal = (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nyi((ushort)base.SessionID, bEnable, (OcaString*)userName, (OcaString*)passwordHash);

		
		GC.KeepAlive(userName);
		GC.KeepAlive(passwordHash);

		return retVal;
	}

	/// <summary>
	/// Like the other End methods, returns whatever status Module1.nyk reports for the handle.
	/// </summary>
	public Oca.Occ.DataTypes.Framework.OcaStatus EndConfigureDiagnosticsView(Oca.Occ.DataTypes.OcaUint32 handle)
	{
		
		return (Oca.Occ.DataTypes.Framework.OcaStatus)Module1.nyk((ushort)base.SessionID, (uint)handle);
	}





}
}
