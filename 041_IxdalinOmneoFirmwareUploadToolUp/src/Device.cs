using System;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using Oca.Occ.DataTypes.Framework;
using Ixdalin.Omneo.DataTypes;
using Oca.Ocp1;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   /// <summary>
   /// The PhysicalDevice class contains all the information that the FirmwareUploadInterface needs to know about 
   /// a physical device.  In the case of a device which has multiple Ethernet interfaces, there will be a PhysicalDevice
   /// object for each Ethernet interface.  
   /// </summary>
   public class PhysicalDevice
   {
      private ulong m_id;
      private string m_hostName;
      private ushort m_port;
      private string m_deviceName;
      private uint m_modelId;
      private string m_serialNumber;
      private ulong m_legacySerialNumber;
      private string m_userInventoryCode;
      private string m_role;
      private string m_ipAddress;
      private ulong m_macAddress;
      private ReadOnlyCollection<Oca.Occ.DataTypes.Framework.OcaVersion> m_versions;
      private bool m_bIsInBootloader;
      private string m_registrationType;
      private string m_domainName;
      private FirmwareUploadConnectionStatus m_deviceConnectionStatus;

      /// <summary>
      /// Accesses the physical device id, which is the MAC address of the outgoing interface of the device.
      /// </summary>
      public ulong PhysicalDeviceId
      {
         get { return m_id; }
      }

      /// <summary>
      /// Accesses the hostname of the device, which is currently used to identify the device during firmware upload.
      /// </summary>
      public string Hostname
      {
         get { return m_hostName; }
      }

      /// <summary>
      /// Accesses the port of the device, which is currently used to identify the device during firmware upload.
      /// </summary>
      public ushort Port
      {
         get { return m_port; }
      }

      /// <summary>
      /// Accesses the name of the device, as it was discovered.
      /// </summary>
      public string DeviceName
      {
         get { return m_deviceName; }
      }

      /// <summary>
      /// Accesses the model Id of the device.
      /// </summary>
      public uint ModelId
      {
         get { return m_modelId; }
      }

      /// <summary>
      /// Accesses the serial number of the device.
      /// </summary>
      public string SerialNumber
      {
         get { return m_serialNumber; }
      }

      /// <summary>
      /// Accesses the legacy serial number of the device.
      /// </summary>
      public ulong LegacySerialNumber
      {
         get { return m_legacySerialNumber; }
      }

      /// <summary>
      /// Accesses the user inventory code of the device.
      /// </summary>
      public string UserInventoryCode
      {
         get { return m_userInventoryCode; }
      }

      /// <summary>
      /// Accesses the role of the device.
      /// </summary>
      public string Role
      {
         get { return m_role; }
      }

      /// <summary>
      /// Accesses the IP Address of the device, which is currently used to identify the device during firmware upload.
      /// </summary>
      public string IPAddress
      {
         get { return m_ipAddress; }
      }

      /// <summary>
      /// Accesses the MAC of the device.
      /// </summary>
      public ulong MACaddress
      {
         get { return m_macAddress; }
      }

      /// <summary>
      /// Accesses the OCA versions of the device.
      /// </summary>
      public ReadOnlyCollection<Oca.Occ.DataTypes.Framework.OcaVersion> Versions
      {
         get { return m_versions; }
      }

      /// <summary>
      /// Determines whether this device is in bootloader or application mode.
      /// </summary>
      public bool IsInBootloader
      {
         get { return m_bIsInBootloader; }
      }

      /// <summary>
      /// Accesses the OCA registration type which was used to find the device during discovery.
      /// </summary>
      public string RegistrationType
      {
         get { return m_registrationType; }
      }

      /// <summary>
      /// Accesses the OCA domain name which was used for the device on discovery.
      /// </summary>
      public string DomainName
      {
         get { return m_domainName; }
      }

      /// <summary>
      /// Gets the device connection status.
      /// </summary>
      public FirmwareUploadConnectionStatus DeviceConnectionStatus
      {
         get { return m_deviceConnectionStatus; }
      }

      /// <summary>
      /// Initializes a new instance of the <see cref="PhysicalDevice"/> class.
      /// </summary>
      /// <param name="physicalDeviceId">The device id.</param>
      /// <param name="hostName">The hostname.</param>
      /// <param name="port">The port number.</param>
      /// <param name="deviceName">The name of the device.</param>
      /// <param name="modelId">The model Id of the device.</param>
      /// <param name="serialNumber">The serial number of the device.</param>
      /// <param name="legacySerialNumber">The legacy serial number of the device.</param>
      /// <param name="userInventoryCode">The user inventory code of the device.</param>
      /// <param name="role">The role of the device.</param>
      /// <param name="ipAddress">The IP Address of the device.</param>
      /// <param name="macAddress">The MAC Address of the device.</param>
      /// <param name="versions">The OCA versions of the device.</param>
      /// <param name="registrationType">The RegistrationType of the device.</param>
      /// <param name="domainName">The DomainName of the device.</param>
      /// <param name="deviceConnectionStatus">The connection status of the device.</param>
      public PhysicalDevice( ulong physicalDeviceId, string hostName, ushort port, string deviceName, uint modelId, string serialNumber, ulong legacySerialNumber, string userInventoryCode, string role, string ipAddress, ulong macAddress, string registrationType, string domainName, ReadOnlyCollection<Oca.Occ.DataTypes.Framework.OcaVersion> versions, FirmwareUploadConnectionStatus deviceConnectionStatus)
      {
         m_id = physicalDeviceId;
         m_hostName = hostName;
         m_port = port;
         m_deviceName = deviceName;
         m_modelId = modelId;
         m_serialNumber = serialNumber;
         m_legacySerialNumber = legacySerialNumber;
         m_userInventoryCode = userInventoryCode;
         m_role = role;
         m_ipAddress = ipAddress;
         m_macAddress = macAddress;
         m_versions =  versions;

         // The component list is built only to derive the bootloader flag below; a null versions
         // collection leaves it empty.
         List<OmneoComponent> components = new List<OmneoComponent>();

         if( m_versions != null )
         {
            foreach( OcaVersion version in m_versions )
            {
               components.Add( version.Component );
            }
         }

         // A device counts as in bootloader when it reports Ocp1 but not Transparent, or when it
         // was found under the update registration type, compared without regard to case. With no
         // versions, only the registration type can set the flag.
         m_bIsInBootloader = ( ( !components.Contains( OmneoComponent.Transparent ) ) && ( components.Contains( OmneoComponent.Ocp1 ) ) ) || ( "_ocp-updt._tcp.".Equals( registrationType, StringComparison.OrdinalIgnoreCase ) );

         m_registrationType = registrationType;
         m_domainName = domainName;
         m_deviceConnectionStatus = deviceConnectionStatus;
      }

      /// <summary>
      /// Returns a copy of the physical device.
      /// </summary>
      /// <returns></returns>
      public PhysicalDevice Copy()
      {
         // The versions collection is shared with the copy, not cloned. IsInBootloader is derived
         // again from the same inputs, so the copy gets the same value.
         return new PhysicalDevice( m_id, m_hostName, m_port, m_deviceName, m_modelId, m_serialNumber, m_legacySerialNumber, m_userInventoryCode, m_role, m_ipAddress, m_macAddress, m_registrationType, m_domainName, m_versions, m_deviceConnectionStatus );
      }
   }

   /// <summary>
   /// The LogicalDevice class contains all the information that the FirmwareUploadManager needs to know about a 
   /// logical device.  Its ID is a unique identifier made from the serial number, the model Id and type of the 
   /// leading component.  The PhysicalDevice objects which correspond with this logical device are stored in this 
   /// class in a Dictionary which gives easy access to the data.  
   /// </summary>
   public class LogicalDevice
   {
      private ulong m_id;
      private string m_serialNumber;
      private string m_modelName;
      private ulong m_leadingModelId;
      private bool m_isPartiallyDiscovered;
      Dictionary<ulong, PhysicalDevice> m_physicalDevices;

      /// <summary>
      /// Accesses the Id of the device.  This Id contains three distinct parts: the serial number of the device, 
      /// the model of the device and the role of the device.  These are combined using a left-shift command which 
      /// makes it easier for other areas of the code to determine these parameters.
      /// </summary>
      public ulong LogicalDeviceId
      {
         get { return m_id; }
      }

      /// <summary>
      /// Accesses the serial number of the device.
      /// </summary>
      public string SerialNumber
      {
         get { return m_serialNumber; }
      }

      /// <summary>
      /// Accesses the model name of the device.
      /// </summary>
      public string ModelName
      {
         get { return m_modelName; }
      }

      /// <summary>
      /// Accesses the leading model id of the device.
      /// </summary>
      public ulong LeadingModelId
      {
         get { return m_leadingModelId; }
      }

      /// <summary>
      /// Flags whether key properties of this logical device are not yet known (i.e. the device has not fully been discovered).
      /// </summary>
      public bool IsPartiallyDiscovered
      {
         get { return m_isPartiallyDiscovered; }
         // This is the only settable property, so discovery can clear the flag once the remaining
         // properties are known without building a new object.
         set { m_isPartiallyDiscovered = value; }
      }

      /// <summary>
      /// Accesses the physical devices of this logical device.  The key is the physical device Id.
      /// </summary>
      public Dictionary<ulong, PhysicalDevice> PhysicalDevices
      {
         get { return m_physicalDevices; }
      }

      /// <summary>
      /// Initializes a new instance of the <see cref="LogicalDevice"/> class.
      /// </summary>
      /// <param name="logicalDeviceId">The device id of the device.</param>
      /// <param name="serialNumber">The serial number of the device.</param>
      /// <param name="modelName">The model name of the device.</param>
      /// <param name="leadingModelId">The leading model Id of the device.</param>
      /// <param name="physicalDevices">The physical devices which make up this device.  These are expected to be filtered
      /// so that only those matching this device are passed in to this parameter.</param>
      public LogicalDevice( ulong logicalDeviceId, string serialNumber, string modelName, ulong leadingModelId, Dictionary<ulong, PhysicalDevice> physicalDevices, bool isPartiallyDiscovered )
      {
         m_id = logicalDeviceId;
         m_serialNumber = serialNumber;
         m_modelName = modelName;
         m_leadingModelId = leadingModelId;
         // The caller's dictionary is copied, so adding or removing entries in it later does not
         // change this device; the PhysicalDevice objects inside are still shared.
         m_physicalDevices = new Dictionary<ulong, PhysicalDevice>( physicalDevices );
         m_isPartiallyDiscovered = isPartiallyDiscovered;
      }
   }

   /// <summary>
   /// This class is used for the added and removed events of the FirmwareUploadManager.
   /// </summary>
   public class LogicalDeviceDiscoveryEventArgs : EventArgs
   {
      private bool m_bAdded;
      private LogicalDevice m_discoveredDevice;

      /// <summary>
      /// Indicator if the device has been added or removed.
      /// </summary>
      public bool Added
      {
         get { return m_bAdded; }
      }

      /// <summary>
      /// The LogicalDevice object which has been added or removed.
      /// </summary>
      public LogicalDevice DiscoveredDevice
      {
         get { return m_discoveredDevice; }
      }

      /// <summary>
      /// Only a reference to the LogicalDevice is kept, so handlers see any later changes to it,
      /// such as its partial-discovery flag.
      /// </summary>
      public LogicalDeviceDiscoveryEventArgs( bool bAdded, LogicalDevice discoveredDevice )
      {
         m_bAdded = bAdded;
         m_discoveredDevice = discoveredDevice;
      }
   }

   /// <summary>
   /// This class is used for the added and removed events of the FirmwareUploadManager.
   /// </summary>
   public class PhysicalDeviceDiscoveryEventArgs : EventArgs
   {
      private bool m_bAdded;
      private PhysicalDevice m_discoveredDevice;

      /// <summary>
      /// Indicator if the device has been added or removed.
      /// </summary>
      public bool Added
      {
         get { return m_bAdded; }
      }

      /// <summary>
      /// The PhysicalDevice object which has been added or removed.
      /// </summary>
      public PhysicalDevice DiscoveredDevice
      {
         get { return m_discoveredDevice; }
      }

      public PhysicalDeviceDiscoveryEventArgs( bool bAdded, PhysicalDevice discoveredDevice )
      {
         m_bAdded = bAdded;
         m_discoveredDevice = discoveredDevice;
      }
   }
}
