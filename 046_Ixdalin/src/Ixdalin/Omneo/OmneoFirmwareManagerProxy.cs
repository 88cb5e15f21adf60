namespace Ixdalin.Omneo
{
	using Oca;
	using Oca.Occ;
	using Oca.Occ.DataTypes;
	using Oca.Occ.DataTypes.Framework;
	using Oca.Occ.Proxies.Managers;
	
    /// <summary>
    /// Binds firmware manager calls to the given session.
    /// </summary>
    public class OmneoFirmwareManagerProxy : OcaFirmwareManagerProxy
	{
		public OmneoFirmwareManagerProxy(OcaSessionID sessionID)
			: base(sessionID)
		{
		}
	}
}
