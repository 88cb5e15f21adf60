/*
 * Carries a memory utilization reading as an OcaUint8, with the session, context and emitter
 * object number handed to OcaEventArgs. Only this assembly can construct it.
 */
namespace Ixdalin.Omneo.Events
{
using System.Diagnostics.CodeAnalysis;
using System.Security;


public class OmneoMemoryUtilizationEventArgs: Oca.Occ.Proxies.Events.OcaEventArgs
{


	private Oca.Occ.DataTypes.OcaUint8 m_memoryUtilization;

	public Oca.Occ.DataTypes.OcaUint8 MemoryUtilization
	{
		get
		{
			return m_memoryUtilization;
		}
	}


	internal OmneoMemoryUtilizationEventArgs(Oca.Occ.DataTypes.Framework.OcaSessionID sessionID, Oca.Occ.DataTypes.OcaBlob context, Oca.Occ.DataTypes.Framework.OcaONo emitterONo, Oca.Occ.DataTypes.OcaUint8 memoryUtilization)
		:base(sessionID, context, emitterONo)
	{
		m_memoryUtilization = memoryUtilization;
	}



}
}
