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

		/// <summary>
		/// Retrieves the installed version of an operating system component package
		/// </summary>
		/// <param name="packageName">Package name</param>
		/// <param name="version">Installed version, null if the package is not installed</param>
		public OcaStatus GetOperatingSystemComponentVersion(OcaString packageName, out OcaString version)
		{
			string installed;
			OcaStatus status = (OcaStatus)NativeModule.OmneoFirmwareManagerGetOperatingSystemComponentVersion((ushort)this.SessionID, packageName.Value, out installed);
			version = null != installed ? new OcaString(installed) : null;
			return status;
		}

		/// <summary>
		/// Verifies the received image against its CRC (verify data: the CRC, 4 bytes big-endian)
		/// </summary>
		public OcaStatus VerifyImage(Ixdalin.Omneo.DataTypes.OmneoCrc crc)
		{
			uint value = (uint)crc.Crc;
			return VerifyImage(new OcaBlob(new byte[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value }));
		}
	}
}
