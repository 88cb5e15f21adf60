using System;

namespace Ixdalin.CAP.OCP
{
  /// <summary>
  /// Holds constants only; the private constructor prevents instances.
  /// </summary>
  public sealed class OcpConstants
  {
		// Port for non-secure connections and port for OCP over TLS
		public const UInt16 INSECURE_CONNECTION_PORT = 9470;
		/// <summary>
		/// TLS connections use the port right after the non-secure one.
		/// </summary>
		public const UInt16 SECURE_CONNECTION_PORT = 9471;

		// Service type string used for DNS-SD to discover OCP devices
    public const string SERVICE_TYPE = "_ocp._tcp"; // do not localize

    // Service type for discovering OCP devices in bootloader mode
    public const string BOOT_LOADER_SERVICE_TYPE = "_ocp-updt._tcp"; // do not localize

    // Service type for searching peer boot loader peer device
    public const string FAILSAFE_SERVICE_TYPE = "_dante-safe._udp"; // do not localize

    private OcpConstants()
    {
    }
  }
}
