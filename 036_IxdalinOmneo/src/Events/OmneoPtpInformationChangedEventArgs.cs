/*
 * Carries the payload of a PTP information change event: the number of unicast devices as an
 * OcaUint8, and the unicast and multicast port states as OmneoArniPortState values. The internal
 * constructor sets the fields once and they are exposed read-only. The session, context and
 * emitter object number go to OcaEventArgs.
 */
namespace Ixdalin.Omneo.Events
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoPtpInformationChangedEventArgs: Oca.Occ.Proxies.Events.OcaEventArgs
{


	private Oca.Occ.DataTypes.OcaUint8 m_numberOfUnicastDevices;
	private Ixdalin.Omneo.DataTypes.OmneoArniPortState m_unicastPortState;
	private Ixdalin.Omneo.DataTypes.OmneoArniPortState m_multicastPortState;

	public Oca.Occ.DataTypes.OcaUint8 NumberOfUnicastDevices
	{
		get
		{
			return m_numberOfUnicastDevices;
		}
	}

	public Ixdalin.Omneo.DataTypes.OmneoArniPortState UnicastPortState
	{
		get
		{
			return m_unicastPortState;
		}
	}

	public Ixdalin.Omneo.DataTypes.OmneoArniPortState MulticastPortState
	{
		get
		{
			return m_multicastPortState;
		}
	}


	/// <summary>
	/// unicastPortState and multicastPortState share a type, so swapping these two arguments still
	/// compiles.
	/// </summary>
	internal OmneoPtpInformationChangedEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Oca.Occ.DataTypes.OcaUint8 numberOfUnicastDevices, Ixdalin.Omneo.DataTypes.OmneoArniPortState unicastPortState, Ixdalin.Omneo.DataTypes.OmneoArniPortState multicastPortState)
		:base(sessionID, context, emitterONo)
	{
		m_numberOfUnicastDevices = numberOfUnicastDevices;
		m_unicastPortState = unicastPortState;
		m_multicastPortState = multicastPortState;
	}



}
}
