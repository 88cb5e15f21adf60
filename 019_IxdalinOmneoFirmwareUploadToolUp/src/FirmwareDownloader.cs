using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Linq;

using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareImageHandling;
using Oca.Occ.DataTypes.Framework;
using Oca.Ocp1;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// FirmwareDownload Upload EventArgs Base.
    /// </summary>
    public abstract class BaseUploadEventArgs : EventArgs
    {
        /// <summary>
        /// Unknown Device hostname.
        /// </summary>
        public const string UNKNOWN_HOST_NAME = "<unknown>";

        private OcpComponent m_component;
        private string m_hostOrIPAddress;
        private int m_port;

        /// <summary>
        /// Component.
        /// </summary>
        public OcpComponent Component
        {
            get { return m_component; }
        }
        /// <summary>
        /// Host or IP Address.
        /// </summary>
        public string HostOrIpAddress
        {
            get { return m_hostOrIPAddress; }
        }
        /// <summary>
        /// Port.
        /// </summary>
        public int Port
        {
            get { return m_port; }
        }

        /// <summary>
        /// FirmwareDownload Upload EventArgs Base.
        /// </summary>
        /// <param name="component">The Firmware Component</param>
        /// <param name="hostOrIPAddress">The host or IP Address</param>
        /// <param name="port">The port of the device</param>
        protected BaseUploadEventArgs(OcpComponent component, string hostOrIPAddress, int port)
        {
            m_component = component;
            // A null or empty host becomes a fixed placeholder, so HostOrIpAddress is never null
            // or empty for display.
            if (string.IsNullOrEmpty(hostOrIPAddress))
            {
                m_hostOrIPAddress = UNKNOWN_HOST_NAME;
            }
            else
            {
                m_hostOrIPAddress = hostOrIPAddress;
            }
            m_port = port;
        }
    }


    /// <summary>
    /// Used to raise a changed event when a discovered device is resolved or removed.
    /// </summary>
    public class DiscoveredDeviceEventArgs : EventArgs
    {
        private string m_deviceSpecific;
        private bool m_bAdded;
        private string m_domainName;
        private string m_fullName;
        private string m_hostIpAddress;
        private string m_hostName;
        private uint m_interfaceIndex;
        private string m_name;
        private ushort m_port;
        private string m_registrationType;
        private ReadOnlyCollection<string> m_txtRecord;

        /// <summary>
        /// Device Specific data
        /// </summary>
        public string DeviceSpecific
        {
            get { return m_deviceSpecific; }
        }
        /// <summary>
        /// If the <see cref="DiscoveredDeviceEventArgs"/> was resolved or removed.
        /// </summary>
        public bool Added
        {
            get { return m_bAdded; }
        }
        /// <summary>
        /// Gets a string that identifies the DNS domain where a registration of a service occurs. <see cref="NetService.DomainName"/>
        /// </summary>
        public string DomainName
        {
            get { return m_domainName; }
        }
        /// <summary>
        /// Gets the fully qualified name of the specified network service in the DNS domain. <see cref="NetService.FullName"/>
        /// </summary>
        public string FullName
        {
            get { return m_fullName; }
        }
        /// <summary>
        /// Gets the IP address of the host that provides the resolved service. <see cref="NetService.HostIpAddresses"/>
        /// </summary>
        public string HostIpAddress
        {
            get { return m_hostIpAddress; }
        }
        /// <summary>
        /// Gets the host name of the specified network service. <see cref="NetService.HostName"/>
        /// </summary>
        public string HostName
        {
            get { return m_hostName; }
        }
        /// <summary>
        /// Gets the interface index of the specified network service. <see cref="NetService.InterfaceIndex"/>
        /// </summary>
        public uint InterfaceIndex
        {
            get { return m_interfaceIndex; }
        }
        /// <summary>
        /// Gets or sets the name of the service instance for the specified network service. <see cref="NetService.Name"/>
        /// </summary>
        public string Name
        {
            get { return m_name; }
        }
        /// <summary>
        /// Gets the port used to connect to the specified network service. <see cref="NetService.Port"/>
        /// </summary>
        public ushort Port
        {
            get { return m_port; }
        }
        /// <summary>
        /// Gets the registration (service) type, with subtype being optional (for example, "_printer._pdl-datastream._tcp.". <see cref="NetService.RegistrationType"/>
        /// </summary>
        public string RegistrationType
        {
            get { return m_registrationType; }
        }
        /// <summary>
        /// Gets a list of text records for the specified network service. <see cref="NetService.TxtRecord"/>
        /// </summary>
        public ReadOnlyCollection<string> TxtRecord
        {
            get { return m_txtRecord; }
        }

        /// <summary>
        /// Used to raise a changed event when a discovered device is added or removed.
        /// </summary>
        /// <param name="deviceSpecific">Device specific data.</param>
        /// <param name="added">Whether the device was added or resolved.</param>
        /// <param name="domainName">Registered domain name of the service</param>
        /// <param name="fullName">Fully qualified name of the specified network service in the DNS domain. </param>
        /// <param name="hostIPAddress">IP address of the host that provides the resolved service. </param>
        /// <param name="hostName">Host name of the specified network service. </param>
        /// <param name="interfaceIndex">Interface index of the specified network service. </param>
        /// <param name="name">Name of the service instance for the specified network service. </param>
        /// <param name="port">Port used to connect to the specified network service. </param>
        /// <param name="registrationType">Registration (service) type, with subtype being optional (for example, "_printer._pdl-datastream._tcp.".)</param>
        /// <param name="txtRecord">A list of DNS text records if any was resolved.</param>
        public DiscoveredDeviceEventArgs(string deviceSpecific,
            bool added,
            string domainName,
            string fullName,
            string hostIPAddress,
            string hostName,
            uint interfaceIndex,
            string name,
            ushort port,
            string registrationType,
            ReadOnlyCollection<string> txtRecord)
        {
            m_deviceSpecific = deviceSpecific;
            m_bAdded = added;
            m_domainName = domainName;
            m_fullName = fullName;
            m_hostIpAddress = hostIPAddress;
            m_hostName = hostName;
            m_interfaceIndex = interfaceIndex;
            m_name = name;
            m_port = port;
            m_registrationType = registrationType;
            m_txtRecord = txtRecord;
        }
    }

    /// <summary>
    /// Description of a Physical Device.
    /// </summary>
    public class PhysicalDevice
    {
        private ulong m_id;
        private string m_deviceSpecific;
        private string m_hostName;
        private ushort m_port;
        private string m_deviceName;
        private uint m_modelId;
        private string m_serialNumber;
        private string m_additionalSerialNumber;
        private ulong m_legacySerialNumber;
        private string m_userInventoryCode;
        private string m_role;
        private string m_ipAddress;
        private ulong m_macAddress;
        private ReadOnlyCollection<OcaVersion> m_versions;
        private string m_deviceRevisionId;
        private bool m_bIsInBootloader;
        private string m_registrationType;
        private string m_domainName;
        private FirmwareUploadConnectionStatus m_deviceConnectionStatus;

        /// <summary>
        /// The Physical Device's unique identifier.
        /// </summary>
        public ulong PhysicalDeviceId
        {
            get { return m_id; }
        }
        /// <summary>
        /// Device specific data.
        /// </summary>
        public string DeviceSpecific
        {
            get { return m_deviceSpecific; }
        }
        /// <summary>
        /// The HostName of the discovered Firmware Update Device.
        /// </summary>
        public string Hostname
        {
            get { return m_hostName; }
        }
        /// <summary>
        /// The Port of the discovered Firmware Update Device.
        /// </summary>
        public ushort Port
        {
            get { return m_port; }
        }
        /// <summary>
        /// The DeviceName of the discovered Firmware Update Device.
        /// </summary>
        public string DeviceName
        {
            get { return m_deviceName; }
        }
        /// <summary>
        /// The Model Id of the discovered device.
        /// </summary>
        public uint ModelId
        {
            get { return m_modelId; }
        }
        /// <summary>
        /// The Serial Number of the discovered device.
        /// </summary>
        public string SerialNumber
        {
            get { return m_serialNumber; }
        }
        /// <summary>
        /// The Additional Serial Number of the device.
        /// </summary>
        public string AdditionalSerialNumber
        {
            get { return m_additionalSerialNumber; }
        }
        /// <summary>
        /// The Legacy Serial Number of the device.
        /// </summary>
        public ulong LegacySerialNumber
        {
            get { return m_legacySerialNumber; }
        }
        /// <summary>
        /// The user Inventory Code of the discovered device.
        /// </summary>
        public string UserInventoryCode
        {
            get { return m_userInventoryCode; }
        }
        /// <summary>
        /// The Role of the discovered device.
        /// </summary>
        public string Role
        {
            get { return m_role; }
        }
        /// <summary>
        /// The IP Address of the discovered device.
        /// </summary>
        public string IPAddress
        {
            get { return m_ipAddress; }
        }
        /// <summary>
        /// The MacAddress of the device.
        /// </summary>
        public ulong MACaddress
        {
            get { return m_macAddress; }
        }
        /// <summary>
        /// The available versions of the device.
        /// </summary>
        public ReadOnlyCollection<OcaVersion> Versions
        {
            get { return m_versions; }
        }
        /// <summary>
        /// The Device Revision Id of the discovered Firmware Update Device.
        /// </summary>
        public string DeviceRevisionId
        {
            get { return m_deviceRevisionId; }
        }
        /// <summary>
        /// If the device is in Bootloader.
        /// </summary>
        public bool IsInBootloader
        {
            get { return m_bIsInBootloader; }
        }
        /// <summary>
        /// The registration type.
        /// </summary>
        public string RegistrationType
        {
            get { return m_registrationType; }
        }
        /// <summary>
        /// The Domain Name.
        /// </summary>
        public string DomainName
        {
            get { return m_domainName; }
        }
        /// <summary>
        /// ConnectionStatus of the device.
        /// </summary>
        public FirmwareUploadConnectionStatus DeviceConnectionStatus
        {
            get { return m_deviceConnectionStatus; }
        }

        /// <summary>
        /// Description of a Physical Device.
        /// </summary>
        /// <param name="physicalDeviceId">Physical Device Id which is computed from poperties of the device.</param>
        /// <param name="deviceSpecific">Device specific data.</param>
        /// <param name="hostName">HostName of the discovered Firmware Update Device.</param>
        /// <param name="port">Port of the discovered Firmware Update Device.</param>
        /// <param name="deviceName">Device Name of the discovered Firmware Update Device.</param>
        /// <param name="modelId">The ModelId.</param>
        /// <param name="serialNumber">The serialNumber.</param>
        /// <param name="additionalSerialNumber">The AdditionalSerialNumber.</param>
        /// <param name="legacySerialNumber">The LegacySerialNumber.</param>
        /// <param name="userInventoryCode">The UserInventoryCode.</param>
        /// <param name="role">The Role.</param>
        /// <param name="ipAddress">The IpAddress.</param>
        /// <param name="macAddress">The MacAddress.</param>
        /// <param name="registrationType">The RegistrationType.</param>
        /// <param name="domainName">The DomainName.</param>
        /// <param name="versions">The version of each OmneoComponent of the device.</param>
        /// <param name="deviceRevisionId">Device Revision Id of the discovered Firmware Update Device</param>
        /// <param name="deviceConnectionStatus">The connectionStatus of the device.</param>
        public PhysicalDevice(ulong physicalDeviceId, string deviceSpecific, string hostName, ushort port, string deviceName, uint modelId, string serialNumber, string additionalSerialNumber, ulong legacySerialNumber, string userInventoryCode, string role, string ipAddress, ulong macAddress,
            string registrationType, string domainName, ReadOnlyCollection<OcaVersion> versions, string deviceRevisionId, FirmwareUploadConnectionStatus deviceConnectionStatus)
        {
            m_id = physicalDeviceId;
            m_deviceSpecific = deviceSpecific;
            m_hostName = hostName;
            m_port = port;
            m_deviceName = deviceName;
            m_modelId = modelId;
            m_serialNumber = serialNumber;
            m_additionalSerialNumber = additionalSerialNumber;
            m_legacySerialNumber = legacySerialNumber;
            m_userInventoryCode = userInventoryCode;
            m_role = role;
            m_ipAddress = ipAddress;
            m_macAddress = macAddress;
            m_versions = versions;
            m_deviceRevisionId = deviceRevisionId;

            // Set IsInBootloader, for backwards compatibility, check the network services registration type.
            List<OmneoComponent> components = new List<OmneoComponent>();
            if (m_versions != null)
            {
                foreach (OcaVersion version in m_versions)
                {
                    components.Add((OmneoComponent)version.Component);
                }
            }
            // A device counts as in the bootloader when its versions list an Undefined component
            // but no DeviceControllerApplication, or when it was registered under the OCP update
            // service type (compared ignoring case). The registration type check keeps devices
            // that report no versions working; if versions is null, only that check can set the
            // flag.
            m_bIsInBootloader = (!components.Contains(OmneoComponent.DeviceControllerApplication) && components.Contains(OmneoComponent.Undefined))
                || FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(registrationType, StringComparison.OrdinalIgnoreCase);

            m_registrationType = registrationType;
            m_domainName = domainName;
            m_deviceConnectionStatus = deviceConnectionStatus;
        }

        /// <summary>
        /// Copy Constructor.
        /// </summary>
        /// <returns>Device</returns>
        public PhysicalDevice Copy()
        {
            // The copy passes the same versions collection instance, so both objects share it.
            // IsInBootloader is not passed; the constructor works it out again from the versions
            // and registration type.
            return new PhysicalDevice(m_id, m_deviceSpecific, m_hostName, m_port, m_deviceName, m_modelId, m_serialNumber,
                m_additionalSerialNumber, m_legacySerialNumber, m_userInventoryCode, m_role, m_ipAddress, m_macAddress,
                m_registrationType, m_domainName, m_versions, m_deviceRevisionId, m_deviceConnectionStatus);
        }

        /// <summary>
        /// Hash code of this instance of physicaldevice.
        /// </summary>
        /// <returns>hash code.</returns>
        public override int GetHashCode()
        {
            // The 64-bit id is cut to its low 32 bits, so two devices whose ids differ only in the
            // high bits share a hash code. Equals still tells them apart, because it compares the
            // full id.
            return (int)m_id;
        }

        /// <summary>
        /// Equals method implementation.
        /// </summary>
        /// <param name="obj">PhysicalDevice object.</param>
        /// <returns>True if is equal to this instance of PhysicalDevice.</returns>
        public override bool Equals(object obj)
        {
            bool bRes = false;
            PhysicalDevice device = obj as PhysicalDevice;
            if (device != null)
            {
                // Equality rests on PhysicalDeviceId alone, so two snapshots of one device with
                // different host, status or versions are equal. Dictionaries and sets keyed on
                // PhysicalDevice therefore treat them as the same entry.
                bRes = device.PhysicalDeviceId == this.PhysicalDeviceId;
            }
            return bRes;
        }
    }

    /// <summary>
    /// Description of a logical device.
    /// </summary>
    public class LogicalDevice
    {
        private ulong m_id;
        private string m_serialNumber;
        private string m_modelName;
        private ulong m_leadingModelId;
        private bool m_isPartiallyDiscovered;
        private Dictionary<ulong, PhysicalDevice> m_physicalDevices;

        /// <summary>  
        /// The Logical Device's unique identifier.  
        /// </summary>  
        public ulong LogicalDeviceId
        {
            get { return m_id; }
        }
        /// <summary>  
        /// The serial number.  
        /// </summary>  
        public string SerialNumber
        {
            get { return m_serialNumber; }
        }
        /// <summary>  
        /// The model name.  
        /// </summary>  
        public string ModelName
        {
            get { return m_modelName; }
        }
        /// <summary>
        /// The leading model id.
        /// </summary>
        public ulong LeadingModelId
        {
            get { return m_leadingModelId; }
        }
        /// <summary>
        /// Specify whether the device is partially discovered
        /// </summary>
        public bool IsPartiallyDiscovered
        {
            get { return m_isPartiallyDiscovered; }
            set { m_isPartiallyDiscovered = value; }
        }
        /// <summary>
        /// The list of physical devices in this device.
        /// </summary>
        public Dictionary<ulong, PhysicalDevice> PhysicalDevices
        {
            get { return m_physicalDevices; }
        }

        /// <summary>
        /// Description of a logical device.
        /// </summary>
        /// <param name="logicalDeviceId">Logical Device Id which is computed from poperties of the device.</param>
        /// <param name="serialNumber">Serial Number of the device.</param>
        /// <param name="modelName">Model name of the device.</param>
        /// <param name="leadingModelId">Leading model id.</param>
        /// <param name="physicalDevices">List of physical devices in the device.</param>
        /// <param name="isPartiallyDiscovered">Specify whether the device is partially discovered.</param>
        public LogicalDevice(ulong logicalDeviceId, string serialNumber, string modelName, ulong leadingModelId, Dictionary<ulong, PhysicalDevice> physicalDevices, bool isPartiallyDiscovered)
        {
            m_id = logicalDeviceId;
            m_serialNumber = serialNumber;
            m_modelName = modelName;
            m_leadingModelId = leadingModelId;
            // The dictionary is copied, so later adds or removes on the caller's dictionary do not
            // reach this device. The PhysicalDevice values inside are still the same instances. A
            // null argument makes the Dictionary constructor throw ArgumentNullException.
            m_physicalDevices = new Dictionary<ulong, PhysicalDevice>(physicalDevices);
            m_isPartiallyDiscovered = isPartiallyDiscovered;
        }
    }

    /// <summary>
    /// Logical Device discovery event args.
    /// </summary>
    public class LogicalDeviceDiscoveryEventArgs : EventArgs
    {
        private bool m_bAdded;
        private LogicalDevice m_discoveredDevice;

        /// <summary>
        /// Whether if the device was discovered or removed.
        /// </summary>
        public bool Added
        {
            get { return m_bAdded; }
        }

        /// <summary>
        /// The logical device which was discovered or removed.
        /// </summary>
        public LogicalDevice DiscoveredDevice
        {
            get { return m_discoveredDevice; }
        }

        /// <summary>
        /// Creates the DeviceDiscovery EventArgs.
        /// </summary>
        /// <param name="bAdded">Indicates if the device was added or removed.</param>
        /// <param name="discoveredDevice">The discovered FirmwareUploadFWUTDevice of the device.</param>
        public LogicalDeviceDiscoveryEventArgs(bool bAdded, LogicalDevice discoveredDevice)
        {
            m_bAdded = bAdded;
            m_discoveredDevice = discoveredDevice;
        }
    }

    /// <summary>
    /// Physical Device discovery event args.
    /// </summary>
    public class PhysicalDeviceDiscoveryEventArgs : EventArgs
    {
        private bool m_bAdded;
        private PhysicalDevice m_discoveredDevice;

        /// <summary>
        /// Whether if the device was discovered or removed.
        /// </summary>
        public bool Added
        {
            get { return m_bAdded; }
        }

        /// <summary>
        /// The FirmwareUploadFWUTDevice which was discovered or removed.
        /// </summary>
        public PhysicalDevice DiscoveredDevice
        {
            get { return m_discoveredDevice; }
        }

        /// <summary>
        /// Creates the DeviceDiscovery EventArgs.
        /// </summary>
        /// <param name="bAdded">Indicates if the device was added or removed.</param>
        /// <param name="discoveredDevice">The discovered FirmwareUploadFWUTDevice of the device.</param>
        public PhysicalDeviceDiscoveryEventArgs(bool bAdded, PhysicalDevice discoveredDevice)
        {
            m_bAdded = bAdded;
            m_discoveredDevice = discoveredDevice;
        }
    }

    /// <summary>
    /// EventArgs which contains boolean flag
    /// </summary>
    public class BooleanEventArgs : EventArgs
    {
        private bool m_bSet;

        /// <summary>
        /// Determine if flag is set
        /// </summary>
        public bool IsSet
        {
            get { return m_bSet; }
        }

        /// <summary>
        /// Create EventArgs with boolean
        /// </summary>
        /// <param name="bSet">boolean flag</param>
        public BooleanEventArgs(bool bSet)
        {
            m_bSet = bSet;
        }
    }

    /// <summary>
    /// The data for FirmwareUpload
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
        private FirmwareImageFileHeader m_header;
        private FirmwareImageHeader m_componentHeader;

        /// <summary>
        /// The Physical Device's unique identifier.
        /// </summary>
        public ulong PhysicalDeviceId
        {
            get { return m_physicalDeviceId; }
        }
        /// <summary>
        /// Flag indicating weather IPv6 should be used. 
        /// Default is to use IPv4.
        /// </summary>
        public bool UseIPv6
        {
            get { return m_bUseIPv6; }
        }
        /// <summary>
        /// The Host or IP Address
        /// </summary>
        public string HostOrIPAddress
        {
            get { return m_hostOrIPAddress; }
        }
        /// <summary>
        /// The port
        /// </summary>
        public int Port
        {
            get { return m_port; }
        }
        /// <summary>
        /// The Firmware's Component
        /// </summary>
        public OmneoComponent Component
        {
            get { return m_component; }
        }
        /// <summary>
        /// Crc
        /// </summary>
        public Int32 Crc
        {
            get { return m_crc; }
        }
        /// <summary>
        /// The FirmwareImageFileHeader.
        /// </summary>
        public FirmwareImageFileHeader Header
        {
            get { return m_header; }
        }
        /// <summary>
        /// The FirmwareImageHeader application for this component.
        /// </summary>
        public FirmwareImageHeader ComponentHeader
        {
            get { return m_componentHeader; }
        }

        /// <summary>
        /// Constructs FirmwareImageData
        /// </summary>
        /// <param name="data">The firmware image data (including FirmwareImageFileHeader).</param>
        /// <param name="bUseIPv6">flag using Use IPv6.  False, IPv4 will be used.</param>
        /// <param name="hostOrIPAddress">Host name or IP address to </param>
        /// <param name="port">The TCP port to connect to.</param>
        /// <param name="physicalDeviceId">The physical device id.</param>
        /// <param name="component">The component to target.</param>
        /// <param name="crc">The CRC that was used.</param>
        /// <param name="header">The FirmwareImageFileHeader.</param>
        /// <param name="componentHeader">The applicable FirmwareImageHeader.</param>
        public FirmwareImageData(ulong physicalDeviceId, bool bUseIPv6, string hostOrIPAddress, int port, OmneoComponent component, byte[] data, Int32 crc,
            FirmwareImageFileHeader header, FirmwareImageHeader componentHeader)
        {
            m_physicalDeviceId = physicalDeviceId;
            m_bUseIPv6 = bUseIPv6;
            m_hostOrIPAddress = hostOrIPAddress;
            m_port = port;
            m_component = component;
            m_data = data;
            m_crc = crc;
            m_header = header;
            m_componentHeader = componentHeader;
        }

        /// <summary>
        /// Gets the data for this image.
        /// </summary>
        /// <returns></returns>
        public byte[] GetData()
        {
            // Returns the internal array itself, not a copy, so writes by the caller change the
            // data this object holds.
            return m_data;
        }

    }

    /// <summary>
    /// FirmwareUpload helpers and constants.
    /// </summary>
    public static class FirmwareUploadManagerHelpers
    {
        /// <summary>
        /// The DNSSD REG TYPE to use for legacy failsafe devices.
        /// </summary>
        public const string REG_TYPE_DANTE_FAILSAFE = "_dante-safe._udp.";
        /// <summary>
        /// The OCP.1 Registration Type.
        /// </summary>
        public const string REG_TYPE_OCP = "_ocp._tcp.";
        /// <summary>
        /// The OCP.1 Updt Registation type.
        /// </summary>
        public const string REG_TYPE_OCP_UPDT = "_ocp-updt._tcp.";
        /// <summary>
        /// The DNSSD REG TYPE used for all OCP.1 including secure.
        /// </summary>
        public static readonly string REG_TYPE_OCA = Ocp1Network.InsecureRegistrationType + ".";
        /// <summary>
        /// The DNSSD REG TYPE used for OCA Security.
        /// </summary>
        public static readonly string REG_TYPE_OCA_SEC = Ocp1Network.SecureRegistrationType + ".";
        /// <summary>
        /// The DNSSD REG Type for domains.
        /// </summary>
        public static readonly string REG_TYPE_DOMAIN = OmneoArniAgent.OmneoDomainServiceType + ".";

        /// <summary>
        /// The keep alive time for Firmware Downloader.
        /// </summary>
        public const int KEEP_ALIVE_TIMEOUT = 30 * 1000;

        /// <summary>
        /// The Invalid Device ID;
        /// </summary>
        public const ulong INVALID_DEVICE_ID = 0;

        /// <summary>
        /// The ONO to communicate with the Firmware Upload Device.
        /// </summary>
        public static readonly OcaONo FWUT_OCA_NETWORK_ONO = (OcaONo)9000u;
    }

    /// <summary>
    /// Firmware Image File Info class.
    /// </summary>
    public class FirmwareImageFileInfo
    {
        private string m_fileName;
        private short m_version;
        private IList<FirmwareImageHeader> m_headers;
        private string m_modelName;
        private string m_modelVersion;
        private string m_modelDescription;
        private ulong m_leadingModelId;

        /// <summary>
        /// Constructs Firmware Image File info.
        /// </summary>
        /// <param name="fileName">The file name of the firmware image.</param>
        /// <param name="version">The Image Version.</param>
        /// <param name="headers">The Headers.</param>
        /// <param name="modelName">The model name.</param>
        /// <param name="modelVersion">The model version.</param>
        /// <param name="modelDescription">The model description.</param>
        /// <param name="leadingModelId">The leading model id.</param>
        public FirmwareImageFileInfo(string fileName, short version, IList<FirmwareImageHeader> headers, string modelName, string modelVersion, string modelDescription, ulong leadingModelId)
        {
            m_fileName = fileName;
            m_version = version;
            m_headers = headers;
            m_modelName = modelName;
            m_modelVersion = modelVersion;
            m_modelDescription = modelDescription;
            m_leadingModelId = leadingModelId;
        }

        /// <summary>
        /// The File name.
        /// </summary>
        public string FileName
        {
            get { return m_fileName; }
        }
        /// <summary>
        /// The Version
        /// </summary>
        public short Version
        {
            get { return m_version; }
        }
        /// <summary>
        /// The Firmware Image Headers for each update component.
        /// </summary>
        public ReadOnlyCollection<FirmwareImageHeader> Headers
        {
            // A new read-only wrapper over the same list is made on each call, so later changes to
            // the list show through. A null headers list makes this getter throw.
            get { return new ReadOnlyCollection<FirmwareImageHeader>(m_headers); }
        }
        /// <summary>
        /// The model name from the meta data in the firmware image file.
        /// </summary>
        public string ModelName
        {
            get { return m_modelName; }
        }
        /// <summary>
        /// The model version from the meta data in the firmware image file.
        /// </summary>
        public string ModelVersion
        {
            get { return m_modelVersion; }
        }
        /// <summary>
        /// The model description from the meta data in the firmware image file.
        /// </summary>
        public string ModelDescription
        {
            get { return m_modelDescription; }
        }
        /// <summary>
        /// The leading model ONO
        /// </summary>
        public ulong LeadingModelId
        {
            get { return m_leadingModelId; }
        }
    }


    /// <summary>
    /// The progress of the download, progress is 0 - 1.0, 1.0 = 100%, 0.1 = 10 %
    /// </summary>
    public class ProgressEventArgs : BaseUploadEventArgs
    {
        private double m_progress;

        /// <summary>
        /// The useful progress info.
        /// </summary>
        public double Progress
        {
            get { return m_progress; }
        }

        /// <summary>
        /// Construct progress of download. Progress is from 0 to 1.0. 
        /// </summary>
        /// <param name="component">The Firmware Component</param>
        /// <param name="hostOrIPAddress">The host or IP address uploading to</param>
        /// <param name="port">The Port of the device being uploaded to.</param>
        /// <param name="progress">The progress of the upload. </param>
        public ProgressEventArgs(OcpComponent component, string hostOrIPAddress, int port, double progress)
            : base(component, hostOrIPAddress, port)
        {
            m_progress = progress;
        }
    }

    /// <summary>
    /// For progress eventHandler
    /// </summary>
    public class GUIProgressEventArgs : ProgressEventArgs
    {
        private ulong m_physicalDeviceId;

        /// <summary>
        /// Physical device id
        /// </summary>
        public ulong PhysicalDeviceId
        {
            get { return m_physicalDeviceId; }
        }

        /// <summary>
        /// Creates GUI progress upload event args
        /// </summary>
        /// <param name="component">the component</param>
        /// <param name="hostOrIPAddress">The host or IP address uploading to</param>
        /// <param name="port">The Port of the device being uploaded to.</param>
        /// <param name="progress">The progress of the upload. </param>
        /// <param name="physicalDeviceId">The physical device the event occurred on.</param>
        public GUIProgressEventArgs(OcpComponent component, string hostOrIPAddress, int port, double progress, ulong physicalDeviceId)
            : base(component, hostOrIPAddress, port, progress)
        {
            m_physicalDeviceId = physicalDeviceId;
        }
    }


    /// <summary>
    /// Component progress event args..
    /// </summary>
    public class GUIComponentProgressEventArgs : EventArgs
    {
        private Dictionary<ulong, Dictionary<OmneoComponent, double>> m_progress;

        /// <summary>
        /// Overall progress mapping.
        /// </summary>
        public Dictionary<ulong, Dictionary<OmneoComponent, double>> Progress
        {
            get { return m_progress; }
        }

        /// <summary>
        /// Update constructor.
        /// </summary>
        /// <param name="progress">The updated component progress for each device and for each component.</param>
        public GUIComponentProgressEventArgs(Dictionary<ulong, Dictionary<OmneoComponent, double>> progress)
        {
            // Only the outer map is copied. The per-device inner dictionaries are shared with the
            // caller, so changing one of them after raising the event also changes what handlers
            // see.
            m_progress = new Dictionary<ulong, Dictionary<OmneoComponent, double>>(progress);
        }
        /// <summary>
        /// Incremental Update constructor.
        /// </summary>
        /// <param name="physicalDeviceId">device id</param>
        /// <param name="component">component</param>
        /// <param name="progress">progress in transfer</param>
        public GUIComponentProgressEventArgs(ulong physicalDeviceId, OmneoComponent component, double progress)
        {
            // Builds a map holding exactly one device with exactly one component, so handlers can
            // use the same shape for full and incremental updates.
            m_progress = new Dictionary<ulong, Dictionary<OmneoComponent, double>>();
            Dictionary<OmneoComponent, double> progressValue = new Dictionary<OmneoComponent, double>();
            progressValue.Add(component, progress);
            m_progress.Add(physicalDeviceId, progressValue);
        }
    }

    /// <summary>
    /// Logical Device progress event args.
    /// </summary>
    public class GUILogicalDeviceProgressEventArgs : EventArgs
    {
        private Dictionary<ulong, double> m_progress;

        /// <summary>
        /// Overall progress mapping.
        /// </summary>
        public Dictionary<ulong, double> Progress
        {
            get { return m_progress; }
        }   

        /// <summary>
        /// Update constructor.
        /// </summary>
        /// <param name="progress">The updated device progress for each device.</param>
        public GUILogicalDeviceProgressEventArgs(Dictionary<ulong, double> progress)
        {
            // The copy keeps later changes to the caller's map out of this event.
            m_progress = new Dictionary<ulong, double>(progress);
        }

        /// <summary>
        /// Incremental Update constructor.
        /// </summary>
        /// <param name="logicalDeviceId">device id</param>
        /// <param name="progress">progress in transfer</param>
        public GUILogicalDeviceProgressEventArgs(ulong logicalDeviceId, double progress)
        {
            m_progress = new Dictionary<ulong, double>();
            m_progress.Add(logicalDeviceId, progress);
        }
    }

    /// <summary>
    /// Provides storage access for the interface.
    /// </summary>
    public class RegistrySettings
    {
        private const string FWUT_BASE_KEY = @"Software\Ixdalin Security Systems\OMNEO Firmware Upload Tool\";
        private const string FAILSAFE_PATH = "FailsafePath";
        private const string FAILSAFE_PATHS = "FailsafePaths";
        private const string FIRMWARE_PATH = "FirmwarePath";
        private const string FIRMWARE_PATHS = "FirmwarePaths";
        private const string INCLUDE_SUB_FOLDERS = "IncludeSubFolders";
        private const string INSTALL_PATH = "InstallPath";
        /// <summary>
        /// PluginPath is the older single-value form and PluginPaths is the subkey list; both are
        /// merged on load.
        /// </summary>
        private const string PLUGIN_PATH = "PluginPath";
        private const string PLUGIN_PATHS = "PluginPaths";
        private const string VERSION = "Version";
        private List<string> m_failsafePaths = new List<string>();
        private List<string> m_firmwarePaths = new List<string>();
        private string m_userFirmwarePath;
        private bool m_includeSubFolders;
        private string m_installPath;
        private string m_version;
        private List<string> m_pluginPaths = new List<string>();
        private Microsoft.Win32.RegistryKey m_baseRegistryKey;

        /// <summary>
        /// Gets the Failsafe Paths.
        /// </summary>
        public ReadOnlyCollection<string> FailsafePaths
        {
            get
            {
                // The wrapper is read-only but live: it reflects any later change to the
                // underlying list, such as a second Load.
                return new ReadOnlyCollection<string>(m_failsafePaths);
            }
        }

        /// <summary>
        /// Gets the Firmware Paths.
        /// </summary>
        public ReadOnlyCollection<string> FirmwarePaths
        {
            get
            {
                // Works on a copy so the stored list is never changed. The user path is only added
                // to the result that is returned.
                List<string> firmwarePaths = new List<string>(m_firmwarePaths);
                if(!string.IsNullOrEmpty(m_userFirmwarePath))
                {
                    bool bIsPath = true;
                    // Both sides are made absolute before comparing, so relative and absolute
                    // forms of one folder match. Path.GetFullPath throws on malformed paths, and
                    // that exception is not caught in this getter.
                    string userPath = Path.GetFullPath(m_userFirmwarePath);
                    foreach (var registryPath in m_firmwarePaths)
                    {
                        string path = Path.GetFullPath(registryPath);
                        // The user path is skipped if it equals a stored path, ignoring case. When
                        // IncludeSubFolders is on, it is also skipped if it lies inside a stored
                        // path. For example, with stored "C:\FW" and user "C:\FW\Dev", the user
                        // path is added only while IncludeSubFolders is false.
                        if (path.Equals(userPath, StringComparison.OrdinalIgnoreCase) ||
                            (IsSubFolderOf(userPath, path) && IncludeSubFolders))
                        {
                            bIsPath = false;
                            break;
                        }
                        // A stored path inside the user path is covered by the user path.
                        if (IsSubFolderOf(path, userPath) && IncludeSubFolders)
                        {
                            firmwarePaths.Remove(registryPath);
                        }
                    }
                    if (bIsPath)
                    {
                        // The added entry is the full form of the path, not the text the user
                        // typed.
                        firmwarePaths.Add(userPath);
                    }
                }
                return new ReadOnlyCollection<string>(firmwarePaths);
            }
        }

        private static bool IsSubFolderOf(string path, string parent)
        {
            string prefix = parent.EndsWith(Path.DirectorySeparatorChar.ToString()) ? parent : parent + Path.DirectorySeparatorChar;
            return path.StartsWith(prefix, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Gets the Custom Firmware Path set by the User.
        /// </summary>
        public string UserFirmwarePath
        {
            get { return m_userFirmwarePath; }
            set {m_userFirmwarePath = value;}
        }
        /// <summary>
        /// Gets whether to search in Paths
        /// </summary>
        public bool IncludeSubFolders
        {
            get { return m_includeSubFolders; }
            set { m_includeSubFolders = value; }
        }

        /// <summary>
        /// Gets the Installation Path of the for this version of the Firmware.
        /// </summary>
        public string InstallPath
        {
            get { return m_installPath; }
        }

        /// <summary>
        /// Gets the Plugin paths.
        /// </summary>
        public ReadOnlyCollection<string> PluginPaths
        {
            get
            {
                return new ReadOnlyCollection<string>(m_pluginPaths);
            }
        }

        /// <summary>
        /// Gets the Version.
        /// </summary>
        public string Version
        {
            get
            {
                return m_version;
            }
        }

        /// <summary>
        /// RegistrySettings Constructor
        /// </summary>
        public RegistrySettings()
        {
            m_baseRegistryKey = GetFWUTRegistryKey();
        }

        /// <summary>
        /// Load the registry values into class.
        /// </summary>
        public void Load()
        {
            ReadRegistryValues();
        }

        /// <summary>
        /// Store the current values in memory in the registry.
        /// </summary>
        public void Store()
        {
            WriteRegistryValues();
        }

        private void ReadRegistryValues()
        {
            // When the key could not be opened, loading does nothing and every setting keeps its
            // default.
            if (m_baseRegistryKey != null)
            {
                string pluginPath = null;

                // Top-level values are read before subkeys, so the single legacy plugin path is
                // known when the PluginPaths subkey is filtered below. Reversing the two loops
                // would let that path be listed twice.
                foreach (string valueKey in m_baseRegistryKey.GetValueNames())
                {
                    if (FAILSAFE_PATH == valueKey)
                    {
                        // The single legacy failsafe value goes in first. Entries from the
                        // FailsafePaths subkey are then added only if not already present,
                        // compared ignoring case.
                        string failsafePath = ReadRegistryStringValue(m_baseRegistryKey, FAILSAFE_PATH);
                        if (!string.IsNullOrEmpty(failsafePath))
                        {
                            if (!m_failsafePaths.Contains(failsafePath, StringComparer.OrdinalIgnoreCase))
                            {
                                m_failsafePaths.Add(failsafePath);
                            }
                        }
                    }
                    else if (FIRMWARE_PATH == valueKey)
                    {
                        m_userFirmwarePath = ReadRegistryStringValue(m_baseRegistryKey, FIRMWARE_PATH);
                    }
                    else if (INCLUDE_SUB_FOLDERS == valueKey)
                    {
                        m_includeSubFolders = ReadRegistryBoolValue(m_baseRegistryKey, INCLUDE_SUB_FOLDERS);
                    }
                    else if (INSTALL_PATH == valueKey)
                    {
                        m_installPath = ReadRegistryStringValue(m_baseRegistryKey, INSTALL_PATH);
                    }
                    else if (PLUGIN_PATH == valueKey)
                    {
                        pluginPath = ReadRegistryStringValue(m_baseRegistryKey, PLUGIN_PATH);
                    }
                    else if (VERSION == valueKey)
                    {
                        m_version = ReadRegistryStringValue(m_baseRegistryKey, VERSION);
                    }
                }

                // Each subkey holds one path per value. The value names are ignored, and only the
                // string data is used.
                foreach (string subKey in m_baseRegistryKey.GetSubKeyNames())
                {
                    if(FAILSAFE_PATHS == subKey)
                    {
                        Microsoft.Win32.RegistryKey failsafeKey = m_baseRegistryKey.OpenSubKey(FAILSAFE_PATHS);
                        if (failsafeKey != null)
                        {
                            foreach (string failsafePath in failsafeKey.GetValueNames())
                            {
                                string path = ReadRegistryStringValue(failsafeKey, failsafePath);
                                if (!string.IsNullOrEmpty(path))
                                {
                                    if (!m_failsafePaths.Contains(path, StringComparer.OrdinalIgnoreCase))
                                    {
                                        m_failsafePaths.Add(path);
                                    }
                                }
                            }
                            failsafeKey.Close();
                        }
                    }
                    else if(FIRMWARE_PATHS == subKey)
                    {
                        Microsoft.Win32.RegistryKey firmwareKey = m_baseRegistryKey.OpenSubKey(FIRMWARE_PATHS);
                        if(firmwareKey != null)
                        {
                            foreach (string firmwarePath in firmwareKey.GetValueNames())
                            {
                                string path = ReadRegistryStringValue(firmwareKey, firmwarePath);
                                if (!string.IsNullOrEmpty(path))
                                {
                                    // Empty or non-string entries and case-insensitive duplicates
                                    // are dropped.
                                    if (!m_firmwarePaths.Contains(path, StringComparer.OrdinalIgnoreCase))
                                    {
                                        m_firmwarePaths.Add(path);
                                    }
                                }
                            }
                            firmwareKey.Close();
                        }
                    }
                    else if (PLUGIN_PATHS == subKey)
                    {
                        Microsoft.Win32.RegistryKey firmwareKey = m_baseRegistryKey.OpenSubKey(PLUGIN_PATHS);
                        if (firmwareKey != null)
                        {
                            foreach (string pluginPathEntry in firmwareKey.GetValueNames())
                            {
                                string path = ReadRegistryStringValue(firmwareKey, pluginPathEntry);
                                if (!string.IsNullOrEmpty(path))
                                {
                                    // The legacy plugin path is left out here because it is
                                    // appended once at the end, so it always comes last in the
                                    // list.
                                    if (!m_pluginPaths.Contains(path, StringComparer.OrdinalIgnoreCase) &&
                                        !path.Equals(pluginPath, StringComparison.OrdinalIgnoreCase))
                                    {
                                        m_pluginPaths.Add(path);
                                    }
                                }
                            }
                            firmwareKey.Close();
                        }
                    }
                }

                //  Allow for old plugin path
                if(!string.IsNullOrEmpty(pluginPath))
                {
                    // The legacy plugin path is appended after all subkey entries, unless it is
                    // already listed. The filter above keeps subkey entries from listing it a
                    // second time.
                    if (!m_pluginPaths.Contains(pluginPath, StringComparer.OrdinalIgnoreCase))
                    {
                        m_pluginPaths.Add(pluginPath);
                    }
                }
            }
        }

        /// <summary>
        /// Only the user firmware path and the subfolder flag are written back. Every other setting
        /// is read-only through this class.
        /// </summary>
        private void WriteRegistryValues()
        {
            WriteRegistryValue(FIRMWARE_PATH, m_userFirmwarePath);
            WriteRegistryValue(INCLUDE_SUB_FOLDERS, m_includeSubFolders);
        }

        private static string ReadRegistryStringValue(Microsoft.Win32.RegistryKey registryKey, string valueName)
        {
            // Values of any kind other than string, and missing values, come back as null.
            return ReadRegistryObjectValue(registryKey, valueName) as string;
        }
        private static bool ReadRegistryBoolValue(Microsoft.Win32.RegistryKey registryKey, string valueName)
        {
            bool bRet = default(bool);
            byte[] value = ReadRegistryObjectValue(registryKey, valueName) as byte[];
            if (value != null)
            {
                if (value.Length > 0)
                {
                    // The flag is stored as binary data, and only a first byte of 1 means true. A
                    // missing, empty or non-binary value reads as false. This matches how the bool
                    // overload of WriteRegistryValue stores it.
                    bRet = value[0] == 1;
                }
            }
            return bRet;
        }
        private static object ReadRegistryObjectValue(Microsoft.Win32.RegistryKey registryKey, string valueName)
        {
            object oRet = null;
            if (registryKey != null)
            {
                try
                {
                    // RegistryKey.GetValue returns null for a value that does not exist. Access
                    // and I/O failures are swallowed, so every failure also reads as null.
                    oRet = registryKey.GetValue(valueName);
                }
                catch (System.Security.SecurityException) { }
                catch (ObjectDisposedException) { }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
            return oRet;
        }
        private void WriteRegistryValue(string valueName, string value)
        {
            if (m_baseRegistryKey != null)
            {
                try
                {
                    // Write failures are swallowed, so Store never throws and gives no sign that a
                    // value was not saved.
                    m_baseRegistryKey.SetValue(valueName, value, Microsoft.Win32.RegistryValueKind.String);
                }
                catch (ArgumentNullException) { }
                catch (ArgumentException) { }
                catch (ObjectDisposedException) { }
                catch (UnauthorizedAccessException) { }
                catch (System.Security.SecurityException) { }
                catch (IOException) { }
            }
        }
        private void WriteRegistryValue(string valueName, bool value)
        {
            if (m_baseRegistryKey != null)
            {
                // Stored as a single byte, 0 or 1, in Binary form, so that ReadRegistryBoolValue
                // can read it back.
                byte[] bValue = new byte[] { value ? (byte)1 : (byte)0 };
                try
                {
                    m_baseRegistryKey.SetValue(valueName, bValue, Microsoft.Win32.RegistryValueKind.Binary);
                }
                catch (ArgumentNullException) { }
                catch (ArgumentException) { }
                catch (ObjectDisposedException) { }
                catch (UnauthorizedAccessException) { }
                catch (System.Security.SecurityException) { }
                catch (IOException) { }
            }
        }

        private static Microsoft.Win32.RegistryKey GetFWUTRegistryKey()
        {
            Microsoft.Win32.RegistryKey regKey = null;
            try
            {
                // The key under LocalMachine is opened for writing. If that is denied, it is
                // opened read-only, so settings can still be read and writes are ignored. If the
                // key does not exist, or no open succeeds, the result is null, and every later
                // read and write becomes a no-op.
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(FWUT_BASE_KEY, true);
            }
            catch (ArgumentNullException) { }
            catch (ObjectDisposedException) { }
            catch (System.Security.SecurityException) { }
            if (regKey == null)
            {
                try
                {
                    regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(FWUT_BASE_KEY, false);
                }
                catch (System.Security.SecurityException) { }
            }
            return regKey;
        }

    }

    /// <summary>
    /// The result of the Upload
    /// </summary>
    public class UploadEventArgs : BaseUploadEventArgs
    {
        private FirmwareUploadStatus m_status;

        /// <summary>
        /// The status result of the upload.
        /// </summary>
        public FirmwareUploadStatus Status
        {
            get { return m_status; }
        }

        /// <summary>
        /// Constructs Upload Event args
        /// </summary>
        /// <param name="component">the component</param>
        /// <param name="hostOrIPAddress">The host or IP address uploading to</param>
        /// <param name="port">The Port of the device being uploaded to.</param>
        /// <param name="status"></param>
        public UploadEventArgs(OcpComponent component, string hostOrIPAddress, int port, FirmwareUploadStatus status)
            : base(component, hostOrIPAddress, port)
        {
            m_status = status;
        }
    }

    /// <summary>
    /// For Upload eventHandler
    /// </summary>
    public class GUIUploadEventArgs : UploadEventArgs
    {
        private ulong m_physicalDeviceId;

        /// <summary>
        /// Physical device id
        /// </summary>
        public ulong PhysicalDeviceId
        {
            get { return m_physicalDeviceId; }
        }

        /// <summary>
        /// Creates GUI upload event args
        /// </summary>
        /// <param name="component">the component</param>
        /// <param name="hostOrIPAddress">The host or IP address uploading to</param>
        /// <param name="port">The Port of the device being uploaded to.</param>
        /// <param name="status">The status result of the upload.</param>
        /// <param name="physicalDeviceId">Physical device the status occurred on</param>
        public GUIUploadEventArgs(OcpComponent component, string hostOrIPAddress, int port, FirmwareUploadStatus status, ulong physicalDeviceId)
            : base(component, hostOrIPAddress, port, status)
        {
            m_physicalDeviceId = physicalDeviceId;
        }
    }


    /// <summary>
    /// The GUI component status args.
    /// </summary>
    public class GUIComponentStatusEventArgs : EventArgs
    {
        private Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> m_status;

        /// <summary>
        /// Results from the upload opertion from the specified physical device for each of affected components.
        /// </summary>
        public Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> Status
        {
            get { return m_status; }
        }
        /// <summary>
        /// Incremental update results for components on a specified physical device.
        /// </summary>
        /// <param name="physicalDeviceId">discovered physical device the result applies to.</param>
        /// <param name="component">the component</param>
        /// <param name="status">The result.</param>
        public GUIComponentStatusEventArgs(ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status)
        {
            m_status = new Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>>();
            Dictionary<OmneoComponent, FirmwareUploadStatus> ComponentStatus = new Dictionary<OmneoComponent, FirmwareUploadStatus>();
            ComponentStatus.Add(component, status);
            m_status.Add(physicalDeviceId, ComponentStatus);
        }

        /// <summary>
        /// Update results for components on a specified physical device.
        /// </summary>
        /// <param name="status">results for components trasferred to.</param>
        public GUIComponentStatusEventArgs(Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> status)
        {
            // The status map is stored as given, without a copy, unlike the progress event args.
            // Handlers and the sender share one instance.
            m_status = status;
        }
    }
}
