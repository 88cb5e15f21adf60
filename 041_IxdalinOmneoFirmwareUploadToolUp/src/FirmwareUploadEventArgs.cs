using System;
using Ixdalin.Omneo.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Ocp1;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   /// <summary>
   /// This class is used for the PreUpload, PostUpload, PreReset, PostReset and PreClear events and
   /// indicates whether the event has been set or cleared.
   /// </summary>
   public class BooleanEventArgs : EventArgs
   {
      private bool m_bSet;

      /// <summary>
      /// Identifies if the relevant event has been set or cleared.
      /// </summary>
      public bool IsSet
      {
         get { return m_bSet; }
      }

      public BooleanEventArgs( bool bSet )
      {
         m_bSet = bSet;
      }
   }

   /// <summary>
   /// The FirmwareImageData provides a container class for the relevant information that the Firmware Upload Manager 
   /// needs to upload an image to a device.
   /// </summary>
   public class FirmwareImageData
   {
      private ulong m_physicalDeviceId;
      private bool m_bUseIPv6;
      private string m_hostOrIPAddress;
      private int m_port;
      private OmneoComponent m_component;
      private byte[] m_data;
      private int m_crc;

      public ulong PhysicalDeviceId
      {
         get { return m_physicalDeviceId; }
      }

      public bool UseIPv6
      {
         get { return m_bUseIPv6; }
      }

      public string HostOrIPAddress
      {
         get { return m_hostOrIPAddress; }
      }

      public int Port
      {
         get { return m_port; }
      }

      public OmneoComponent Component
      {
         get { return m_component; }
      }

      public int Crc
      {
         get { return m_crc; }
      }
     

      /// <summary>
      /// The data array and CRC are stored as given; nothing here checks that the CRC matches the
      /// data.
      /// </summary>
      public FirmwareImageData( ulong physicalDeviceId, bool bUseIPv6, string hostOrIPAddress, int port, OmneoComponent component, byte[] data, int crc)
      {
         m_physicalDeviceId = physicalDeviceId;
         m_bUseIPv6 = bUseIPv6;
         m_hostOrIPAddress = hostOrIPAddress;
         m_port = port;
         m_component = component;
         m_data = data;
         m_crc = crc;
      }

      /// <summary>
      /// The array is returned by reference, so changes a caller makes to it also change the image
      /// that gets uploaded.
      /// </summary>
      public byte[] GetData()
      {
         return m_data;
      }
   }

   /// <summary>
   /// This class contains constants used by the FirmwareUploadManager and upload
   /// and diagnostic connections.
   /// </summary>
   public static class FirmwareUploadManagerHelpers
   {
      /// <summary>
      /// The DANTE failsafe registration type.
      /// </summary>
      public const string REG_TYPE_DANTE_FAILSAFE = "_dante-safe._udp.";

      /// <summary>
      /// The OCA registration type.
      /// </summary>
      public static readonly string REG_TYPE_OCA = Ocp1Network.InsecureRegistrationType + ".";

      /// <summary>
      /// The secure OCA registration type.
      /// </summary>
      public static readonly string REG_TYPE_OCA_SEC = Ocp1Network.SecureRegistrationType + ".";

      /// <summary>
      /// The OCA/OCP-1 registration type.
      /// </summary>
      public const string REG_TYPE_OCP = "_ocp._tcp.";

      /// <summary>
      /// The bootloader registration type.
      /// </summary>
      public const string REG_TYPE_OCP_UPDT = "_ocp-updt._tcp.";

      /// <summary>
      /// The domain registration type.
      /// </summary>
      public static readonly string REG_TYPE_DOMAIN = OmneoArniAgent.OmneoDomainServiceType + ".";

      /// <summary>
      /// Timeout for connections which we expect to send a keep-alive in (millis)
      /// </summary>
      public const int KEEP_ALIVE_TIMEOUT = 30 * 1000;

      /// <summary>
      /// The const value for an invalid device id.
      /// </summary>
      public const ulong INVALID_DEVICE_ID = 0;

      /// <summary>
      /// An OCA Ono temporarily provided by the Firmware Upload Tool for OCA communication. This OCA Ono matches an OCA Ono that is dynamically available to external customers.
      /// </summary>
      public static readonly OcaONo FWUT_OCA_NETWORK_ONO = (OcaONo)9000u;
   }
}
