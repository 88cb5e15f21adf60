/*
 * Keeps the registry of discovered network devices and the firmware images on disk that the upload
 * tool works with. Discovery reports enter through SetPhysicalDevice, UpdatePhysicalDevice and
 * RemovePhysicalDevice. Each physical entry is stored by its ID and by host name, then grouped
 * into a PhysicalDeviceContainer keyed by LegacySerialNumber, and the container's LogicalDevice is
 * registered under an ID taken from a running counter. LogicalDeviceDiscovered announces
 * registered or refreshed logical devices (true) and reported removals (false). Initialize must
 * run first: it scans the firmware directories in parallel, rebuilds the model table used by the
 * model lookups and publishes the firmware list. Each map has its own lock object, and where locks
 * nest they are taken in the order containers, logical devices, physical-to-logical IDs.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Threading.Tasks;
using Ixdalin.Omneo.FirmwareImageHandling;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class DeviceAdministration
    {
        /// <summary>
        /// Raised with true from SetPhysicalDevice, UpdatePhysicalDevice and
        /// OnLogicalDeviceDiscoveredPartially while the logical-device lock is held, and with false
        /// from RemovePhysicalDevice outside that lock; handlers run synchronously on the caller's
        /// thread.
        /// </summary>
        public event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscovered;

        /// <summary>
        /// Model table filled by LoadFirmwareImages from firmware file headers; SetPhysicalDevice
        /// uses it to resolve a device's model name, model IDs and leading model ID when it creates
        /// a container.
        /// </summary>
        private DeviceModelAdministration m_deviceModelAdministration;

        /// <summary>
        /// Next logical-device ID. It starts at 1 and is post-incremented once per new container,
        /// so IDs run 1, 2, 3 and 0 stays free as the "not found" result of
        /// GetLogicalDeviceIdByPhysicalId. Teardown does not reset it.
        /// </summary>
        private ulong m_uniqueLogicalDeviceId;

        #region PhysicalDevices

        /// <summary>
        /// Every accepted physical device, keyed by PhysicalDeviceId and guarded by
        /// m_physicalDevicesLocker.
        /// </summary>
        private Dictionary<ulong, PhysicalDevice> m_physicalDevices;
        private object m_physicalDevicesLocker = new object();

        #endregion

        #region LogicalDevices

        /// <summary>
        /// Logical devices, keyed by the ID their container was created with.
        /// </summary>
        private Dictionary<ulong, LogicalDevice> m_logicalDevicesById;
        private object m_logicalDevicesByIdLocker = new object();

        /// <summary>
        /// Containers grouping the physical entries of one unit; the key used everywhere below is
        /// LegacySerialNumber, not SerialNumber.
        /// </summary>
        private Dictionary<ulong, PhysicalDeviceContainer> m_physicalDeviceContainersBySerialNumber;
        private object m_physicalDeviceContainersBySerialNumberLocker = new object();

        /// <summary>
        /// Reverse index from a physical device ID to its logical ID. Entries are only added when
        /// the key is absent and are never overwritten, so the first mapping recorded for a
        /// physical ID stays until Teardown.
        /// </summary>
        private Dictionary<ulong, ulong> m_physicalToLogicalId;
        private object m_physicalToLogicalIdLocker = new object();

        /// <summary>
        /// Latest physical entry per Hostname; the registration-type, port and domain lookups and
        /// GetPhysicalDeviceIdByHostName read it.
        /// </summary>
        private Dictionary<string, PhysicalDevice> m_physicalDevicesByHostName;
        private object m_physicalDevicesByHostNameLocker = new object();

        #endregion

        #region FirmwareImageFiles

        /// <summary>
        /// Firmware list published by LoadFirmwareImages; null until Initialize has run.
        /// </summary>
        private ReadOnlyCollection<FirmwareImageFileInfo> m_firmwareImageFiles;
        private object m_firmwareImageFilesLocker = new object();

        /// <summary>
        /// Read without the lock. LoadFirmwareImages replaces the whole collection rather than
        /// changing it, so a caller gets either the previous list or the new one, or null before
        /// Initialize.
        /// </summary>
        public ReadOnlyCollection<FirmwareImageFileInfo> AvailableFirmware => m_firmwareImageFiles;

        #endregion

        // Constructor
        public DeviceAdministration()
        {
            // Starting at 1 keeps 0 free as the value the lookup methods return for "no logical
            // device".
            m_uniqueLogicalDeviceId = 1;
            m_logicalDevicesById = new Dictionary<ulong, LogicalDevice>();
            m_physicalDevices = new Dictionary<ulong, PhysicalDevice>();
            m_deviceModelAdministration = new DeviceModelAdministration();
            m_physicalToLogicalId = new Dictionary<ulong, ulong>();
            m_physicalDevicesByHostName = new Dictionary<string, PhysicalDevice>();
            m_physicalDeviceContainersBySerialNumber = new Dictionary<UInt64, PhysicalDeviceContainer>();
        }

        #region Initialize/Teardown

        /// <summary>
        /// Only loads firmware. It must be called before GetAvailableFirmwareByModel, which
        /// iterates m_firmwareImageFiles and would throw on null. Calling it again rebuilds the
        /// model table and the firmware list from scratch.
        /// </summary>
        public void Initialize(ICollection<string> firmwareDirectories, bool includeSubdirectories)
        {
            LoadFirmwareImages(firmwareDirectories, includeSubdirectories);
        }

        /// <summary>
        /// Empties each map under its own lock, taking one lock at a time. The firmware list and
        /// the logical ID counter are kept, so a later SetPhysicalDevice continues numbering where
        /// it stopped.
        /// </summary>
        public void Teardown()
        {
            lock (m_logicalDevicesByIdLocker)
            {
                m_logicalDevicesById?.Clear();
            }

            lock (m_physicalDevicesLocker)
            {
                m_physicalDevices?.Clear();
            }

            // The model table is emptied too and is refilled only by LoadFirmwareImages through
            // Initialize.
            m_deviceModelAdministration?.Clear();

            lock (m_physicalToLogicalIdLocker)
            {
                m_physicalToLogicalId?.Clear();
            }

            lock (m_physicalDevicesByHostNameLocker)
            {
                m_physicalDevicesByHostName?.Clear();
            }

            lock (m_physicalDeviceContainersBySerialNumberLocker)
            {
                // Containers are disposed before the map is cleared, because after Clear nothing
                // here holds them to dispose later.
                if ( m_physicalDeviceContainersBySerialNumber != null )
                {
                    foreach (var container in m_physicalDeviceContainersBySerialNumber.Values)
                        container.Dispose();
                    
                    m_physicalDeviceContainersBySerialNumber.Clear();
                }
            }
        }

        #endregion

        #region PhysicalDevice

        /// <summary>
        /// PhysicalDevice
        /// </summary>
        /// <param name="deviceSpecific">machine specific id</param>
        /// <param name="hostName">name of the host device</param>
        /// <param name="port">port</param>
        /// <param name="deviceName">name of the device</param>
        /// <param name="modelId">model Id</param>
        /// <param name="serialNumber">serial number</param>
        /// <param name="additionalSerialNumber">additional serial number</param>
        /// <param name="legacySerialNumber">mac address usually</param>
        /// <param name="userInventoryCode">custom name defined by client</param>
        /// <param name="role">role/function</param>
        /// <param name="ipAddress">IP address</param>
        /// <param name="macAddress">MAC address</param>
        /// <param name="registrationType">bonjour service</param>
        /// <param name="domainName">bonjour - name of bonjour service</param>
        /// <param name="versions">firmware and booloader versions</param>
        /// <param name="deviceRevisionId">pcb, pic versions</param>
        /// <param name="status">device connection status</param>
        public void SetPhysicalDevice(string deviceSpecific, string hostName, UInt16 port, string deviceName, UInt32 modelId, string serialNumber, string additionalSerialNumber, ulong legacySerialNumber, string userInventoryCode, string role, string ipAddress, ulong macAddress, string registrationType, string domainName, ReadOnlyCollection<OcaVersion> versions, string deviceRevisionId, FirmwareUploadConnectionStatus status)
        {
            // The MAC address is passed twice, as PhysicalDeviceId (first argument) and as
            // MACaddress, so entries are tracked by MAC. For example, two reports with macAddress
            // 42 but different host names update the same entry 42.
            PhysicalDevice device = new PhysicalDevice(macAddress, deviceSpecific, hostName, port, deviceName, modelId, serialNumber, additionalSerialNumber, legacySerialNumber, userInventoryCode, role, ipAddress, macAddress, registrationType, domainName, versions, deviceRevisionId, status);
            SetPhysicalDevice(device);
        }

        /// <summary>
        /// PhysicalDevice
        /// </summary>
        /// <param name="physicalDevice">physical device</param>
        public void SetPhysicalDevice(PhysicalDevice physicalDevice)
        {
            if (null == physicalDevice)
            {
                throw new ArgumentNullException(nameof(physicalDevice));
            }

            // Becomes true when the entry was stored or replaced, which gates the host-name and
            // container steps. A previously unknown device reported with the special registration
            // type leaves it false and is dropped entirely.
            var bBreak = false;

            if ( null != m_physicalDevices)
            {
                lock (m_physicalDevicesLocker)
                {
                    if (!m_physicalDevices.ContainsKey(physicalDevice.PhysicalDeviceId))
                    {
                        // A previously unseen device is only accepted when its registration type
                        // differs from the special one tested here.
                        if ("_dante-safe._udp." != physicalDevice.RegistrationType)
                        {
                            m_physicalDevices.Add(physicalDevice.PhysicalDeviceId, physicalDevice);
                            bBreak = true;
                        }
                    }
                    else
                    {
                        // For a known device, a normal report replaces the stored entry wholesale.
                        // The special registration type instead builds a merged entry: identity
                        // fields (device specific, host name, port, name, model, serial numbers,
                        // inventory code, MAC) come from the stored entry; IP address,
                        // registration type, domain name and revision come from the report; Role
                        // becomes "Failsafe", Versions null and the status Failsafe.
                        if ("_dante-safe._udp." != physicalDevice.RegistrationType)
                        {
                            // update
                            m_physicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                        }
                        else
                        {
                            // copy
                              physicalDevice = new PhysicalDevice(physicalDevice.PhysicalDeviceId,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].DeviceSpecific,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].Hostname,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].Port,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].DeviceName,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].ModelId,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].SerialNumber,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].AdditionalSerialNumber,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].LegacySerialNumber,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].UserInventoryCode,
                                "Failsafe",
                                physicalDevice.IPAddress,
                                m_physicalDevices[physicalDevice.PhysicalDeviceId].MACaddress,
                                physicalDevice.RegistrationType,
                                physicalDevice.DomainName,
                                null,
                                physicalDevice.DeviceRevisionId,
                                FirmwareUploadConnectionStatus.Failsafe);
                            // The local now points at the merged entry, so the later steps index
                            // it under the stored host name and hand it to the container.
                            m_physicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                        }

                        // Both branches for a known device continue to the indexing steps below.
                        bBreak = true;
                    }
                }
            }
            // Runs after m_physicalDevicesLocker is released; the host-name and container maps are
            // then updated under their own locks.
            if (bBreak)
            {
                if (null != m_physicalDevicesByHostName)
                {
                    // An entry already under this host name is overwritten, so the map holds the
                    // latest physical entry per host name even if its PhysicalDeviceId differs.
                    lock (m_physicalDevicesByHostNameLocker)
                    {
                        // Update physical device
                        if (m_physicalDevicesByHostName.ContainsKey(physicalDevice.Hostname))
                        {
                            m_physicalDevicesByHostName[physicalDevice.Hostname] = physicalDevice;
                        }
                        else
                        {
                            m_physicalDevicesByHostName.Add(physicalDevice.Hostname, physicalDevice);
                        }
                    }
                }

                if (null != m_physicalDeviceContainersBySerialNumber)
                {
                    lock (m_physicalDeviceContainersBySerialNumberLocker)
                    {
                        // The first entry seen for a LegacySerialNumber creates the container. It
                        // takes the next logical ID and resolves the model name, the model IDs
                        // sharing that name and the leading model ID; later entries with the same
                        // legacy serial join this container. Example: with the counter at 3, a new
                        // legacy serial gets logical ID 3 and the counter moves to 4.
                        if (false == m_physicalDeviceContainersBySerialNumber.ContainsKey(physicalDevice.LegacySerialNumber))
                        {
                            string modelName = m_deviceModelAdministration.GetModelNameById(physicalDevice.ModelId);
                            ulong[] modelIds = m_deviceModelAdministration.GetModelIdsByName(modelName);
                            ulong leadingModelId = m_deviceModelAdministration.GetLeadingModelIdByName(modelName);

                            PhysicalDeviceContainer physicalDeviceContainer = new PhysicalDeviceContainer(
                                m_uniqueLogicalDeviceId++,
                                physicalDevice.SerialNumber,
                                modelName,
                                modelIds,
                                leadingModelId);

                            // Subscribed once per container at creation; a logical device the
                            // container reports through this event is registered and announced by
                            // OnLogicalDeviceDiscoveredPartially.
                            physicalDeviceContainer.LogicalDeviceDiscoveredPartially += OnLogicalDeviceDiscoveredPartially;
                            m_physicalDeviceContainersBySerialNumber.Add(physicalDevice.LegacySerialNumber, physicalDeviceContainer);
                        }

                        // If a new Physical device has been added we must try to update the Logical Device
                        // Update in other road: if the device status was updated, a new Logical Device must be build
                        if (m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].AddDevice(physicalDevice) ||
                            FirmwareUploadConnectionStatus.Application == physicalDevice.DeviceConnectionStatus ||
                           FirmwareUploadConnectionStatus.Bootstrap == physicalDevice.DeviceConnectionStatus)
                        {
                            // Now we can add the logical device if it is available
                            if (null != m_logicalDevicesById)
                            {
                                // The block is reached when AddDevice returns true or the entry's
                                // status is Application or Bootstrap. A known device reporting one
                                // of those statuses is therefore re-announced even when AddDevice
                                // returns false; with any other status and a false result nothing
                                // is registered or raised.
                                lock (m_logicalDevicesByIdLocker)
                                {
                                    // The logical ID comes from the container, so every physical
                                    // entry with the same LegacySerialNumber lands on the same
                                    // logical device.
                                    ulong logicalDeviceId = m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDeviceId;

                                    // First registration stores the container's LogicalDevice
                                    // object and maps every physical ID it already holds to this
                                    // logical ID.
                                    if (false == m_logicalDevicesById.ContainsKey(logicalDeviceId))
                                    {
                                        m_logicalDevicesById.Add(logicalDeviceId, m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDevice);

                                        // The physical-to-logical lock is taken inside the
                                        // logical-devices lock, the same nesting
                                        // OnLogicalDeviceDiscoveredPartially uses.
                                        foreach (ulong physicalDeviceId in m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Keys)
                                        {
                                            lock (m_physicalToLogicalIdLocker)
                                            {
                                                if (false == m_physicalToLogicalId.ContainsKey(physicalDeviceId))
                                                {
                                                    m_physicalToLogicalId.Add(physicalDeviceId, logicalDeviceId);
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // When the logical device is already registered, only the
                                        // reporting entry is mapped. It is then written into the
                                        // stored logical device's PhysicalDevices, added or
                                        // replaced by its PhysicalDeviceId.
                                        lock (m_physicalToLogicalIdLocker)
                                        {
                                            if (false == m_physicalToLogicalId.ContainsKey(physicalDevice.PhysicalDeviceId))
                                            {
                                                m_physicalToLogicalId.Add(physicalDevice.PhysicalDeviceId, logicalDeviceId);
                                            }
                                        }

                                        // Update logical device with physical device
                                        if (!m_logicalDevicesById[logicalDeviceId].PhysicalDevices.ContainsKey(physicalDevice.PhysicalDeviceId))
                                        {
                                            m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Add(physicalDevice.PhysicalDeviceId, physicalDevice);
                                        }
                                        else
                                        {
                                            m_logicalDevicesById[logicalDeviceId].PhysicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                                        }
                                    }

                                    // Now we can advertise the new logical device
                                    LogicalDeviceDiscovered?.Invoke(this, new LogicalDeviceDiscoveryEventArgs(true, m_logicalDevicesById[logicalDeviceId]));
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// UpdatePhysicalDevice - update physical device after device name change
        /// </summary>
        /// <param name="physicalDeviceId">Physical Device ID</param>
        /// <param name="hostName">host name</param>
        /// <param name="ipAddress">ipaddress</param>
        /// <param name="port">port</param>
        /// <param name="deviceName">name of the device</param>
        /// <param name="registrationType">bonjour service</param>
        /// <param name="domainName">domain name</param>
        public void UpdatePhysicalDevice(ulong physicalDeviceId, string hostName, string ipAddress, ushort port, string deviceName, string registrationType, string domainName)
        {
            // Becomes true only for a known ID with a registration type other than the special
            // one. An unknown ID or the special type leaves every map untouched and raises
            // nothing.
            var bBreak = false;

            PhysicalDevice physicalDevice = null;

            if ( null != m_physicalDevices)
            {
                lock (m_physicalDevicesLocker)
                {
                    if (m_physicalDevices.ContainsKey(physicalDeviceId))
                    {
                        physicalDevice = m_physicalDevices[physicalDeviceId];
                        if ("_dante-safe._udp." != registrationType)
                        {
                            // Builds a fresh entry with host name, port, device name, IP address,
                            // registration type and domain name taken from the arguments. Every
                            // other field, including Versions and the connection status, is copied
                            // from the stored entry.
                            physicalDevice = new PhysicalDevice(physicalDeviceId,
                                m_physicalDevices[physicalDeviceId].DeviceSpecific,
                                hostName,
                                port,
                                deviceName,
                                m_physicalDevices[physicalDeviceId].ModelId,
                                m_physicalDevices[physicalDeviceId].SerialNumber,
                                m_physicalDevices[physicalDeviceId].AdditionalSerialNumber,
                                m_physicalDevices[physicalDeviceId].LegacySerialNumber,
                                m_physicalDevices[physicalDeviceId].UserInventoryCode,
                                m_physicalDevices[physicalDeviceId].Role,
                                ipAddress,
                                m_physicalDevices[physicalDeviceId].MACaddress,
                                registrationType,
                                domainName,
                                m_physicalDevices[physicalDeviceId].Versions,
                                m_physicalDevices[physicalDeviceId].DeviceRevisionId,
                                m_physicalDevices[physicalDeviceId].DeviceConnectionStatus);

                            m_physicalDevices[physicalDeviceId] = physicalDevice;
                            bBreak = true;
                        }
                    }
                }

                // physicalDevice is non-null whenever bBreak is true, so the second test only
                // guards the dereferences below.
                if (bBreak && null != physicalDevice)
                {

                    if (null != m_physicalDevicesByHostName)
                    {
                        // Stored under the new host name, overwriting any entry already under that
                        // name.
                        lock (m_physicalDevicesByHostNameLocker)
                        {
                            // Update physical device
                            if (m_physicalDevicesByHostName.ContainsKey(physicalDevice.Hostname))
                            {
                                m_physicalDevicesByHostName[physicalDevice.Hostname] = physicalDevice;
                            }
                            else
                            {
                                m_physicalDevicesByHostName.Add(physicalDevice.Hostname, physicalDevice);
                            }
                        }
                    }

                    if (null != m_physicalDeviceContainersBySerialNumber)
                    {
                        lock (m_physicalDeviceContainersBySerialNumberLocker)
                        {
                            // Indexes the container directly, so one must already exist for the
                            // entry's LegacySerialNumber; SetPhysicalDevice creates it when the
                            // device is first accepted. Unlike SetPhysicalDevice, nothing is
                            // registered or announced unless AddDevice returns true; the
                            // connection status does not force it.
                            if (m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].AddDevice(physicalDevice))
                            {
                                // succeeded to update the Physical Device: we can now update the Logical Device
                                if (null != m_logicalDevicesById)
                                {
                                    lock (m_logicalDevicesByIdLocker)
                                    {
                                        ulong logicalDeviceId = m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDeviceId;

                                        // Same registration steps as SetPhysicalDevice: register
                                        // the container's logical device on first sight, otherwise
                                        // add or replace this entry in its PhysicalDevices.
                                        if (false == m_logicalDevicesById.ContainsKey(logicalDeviceId))
                                        {
                                            m_logicalDevicesById.Add(logicalDeviceId, m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDevice);

                                            foreach (ulong physicalDevId in m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Keys)
                                            {
                                                lock (m_physicalToLogicalIdLocker)
                                                {
                                                    if (false == m_physicalToLogicalId.ContainsKey(physicalDevId))
                                                    {
                                                        m_physicalToLogicalId.Add(physicalDevId, logicalDeviceId);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Update logical device with physical device
                                            if (!m_logicalDevicesById[logicalDeviceId].PhysicalDevices.ContainsKey(physicalDevice.PhysicalDeviceId))
                                            {
                                                m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Add(physicalDevice.PhysicalDeviceId, physicalDevice);
                                            }
                                            else
                                            {
                                                m_logicalDevicesById[logicalDeviceId].PhysicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                                            }
                                        }

                                        // Now we can advertise the new logical device
                                        LogicalDeviceDiscovered?.Invoke(this, new LogicalDeviceDiscoveryEventArgs(true, m_logicalDevicesById[logicalDeviceId]));
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        public void RemovePhysicalDevice(string hostName, string registrationType)
        {
            // The host name resolves through GetPhysicalDeviceIdByHostName. That call also matches
            // by device name and returns 0 when nothing matches, which is treated here as no
            // device.
            var nDeviceId = GetPhysicalDeviceIdByHostName(hostName);

            PhysicalDevice physicalDevice = null;
            if (0 != nDeviceId)
            {
                if (null != m_physicalDevices)
                {
                    lock (m_physicalDevicesLocker)
                    {
                        if (m_physicalDevices.ContainsKey(nDeviceId))
                        {
                            physicalDevice = m_physicalDevices[nDeviceId];
                        }
                    }
                }
            }
            
            // The removal only applies when the stored registration type equals the given one,
            // compared ordinally and ignoring case. A removal reported for one service type
            // therefore leaves an entry announced under another untouched.
            if (null != physicalDevice && physicalDevice.RegistrationType.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                PhysicalDeviceContainer physicalDeviceContainer = null;
                if ( null != physicalDevice &&
                     null != m_physicalDeviceContainersBySerialNumber)
                {
                    lock (m_physicalDeviceContainersBySerialNumberLocker)
                    {
                        // The container is looked up only when SerialNumber is non-empty, while
                        // the map key is LegacySerialNumber.
                        if ( false == string.IsNullOrEmpty(physicalDevice.SerialNumber) &&
                            m_physicalDeviceContainersBySerialNumber.ContainsKey(physicalDevice.LegacySerialNumber))
                        {
                            physicalDeviceContainer = m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber];
                        }
                    }
                }

                // Nothing is removed from any map. The logical device stays registered and is only
                // reported through LogicalDeviceDiscovered with false.
                if (null != physicalDeviceContainer)
                {
                    LogicalDevice logicalDevice = null;

                    lock (m_logicalDevicesByIdLocker)
                    {
                        if ( m_logicalDevicesById.ContainsKey(physicalDeviceContainer.LogicalDeviceId ))
                        {
                            logicalDevice = m_logicalDevicesById[physicalDeviceContainer.LogicalDeviceId];
                        }
                    }

                    if ( null != logicalDevice && null != LogicalDeviceDiscovered )
                    {
                        LogicalDeviceDiscovered(this, new LogicalDeviceDiscoveryEventArgs(false, logicalDevice));
                    }
                }
            }
        }

        #endregion

        #region LogicalDevice/PhysicalDevice

        /// <summary>
        /// Returns 0 when the physical ID was never mapped; real logical IDs start at 1, so 0
        /// cannot be mistaken for one.
        /// </summary>
        public UInt64 GetLogicalDeviceIdByPhysicalId(ulong physicalDeviceId)
        {
            UInt64 logicalDeviceId = 0;

            lock (m_physicalToLogicalIdLocker)
            {
                if (m_physicalToLogicalId.ContainsKey(physicalDeviceId))
                {
                    logicalDeviceId = m_physicalToLogicalId[physicalDeviceId];
                }
            }
            return logicalDeviceId;
        }

        /// <summary>
        /// Returns null for an unknown ID; otherwise it returns the stored LogicalDevice instance
        /// itself, so changes made through it act on the registry's object.
        /// </summary>
        public LogicalDevice GetLogicalDevice(UInt64 logicalDeviceId)
        {
            LogicalDevice logicalDevice = null;
            lock (m_logicalDevicesByIdLocker)
            {
                if (m_logicalDevicesById.ContainsKey(logicalDeviceId))
                {
                    logicalDevice = m_logicalDevicesById[logicalDeviceId];
                }
            }

            return logicalDevice;
        }

        /// <summary>
        /// Unlike GetLogicalDevice, this returns the result of Copy() on the stored entry rather
        /// than the stored reference; null for an unknown ID.
        /// </summary>
        public PhysicalDevice GetPhysicalDevice(UInt64 physicalDeviceId)
        {
            PhysicalDevice physicalDevice = null;
            lock (m_physicalDevicesLocker)
            {
                if (m_physicalDevices.ContainsKey(physicalDeviceId))
                {
                    physicalDevice = m_physicalDevices[physicalDeviceId].Copy();
                }
            }
            return physicalDevice;
        }
        #endregion

        #region FirmwareImage

        /// <summary>
        /// Get available firmware files for a model
        /// </summary>
        /// <param name="modelName">device model name</param>
        /// <returns>firmware files</returns>
        public ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmwareByModel(string modelName)
        {
            // Resolves the name to a leading model ID through the model table that
            // LoadFirmwareImages filled.
            ulong leadingModelId = GetLeadingModelIdByName(modelName);

            List<FirmwareImageFileInfo> firmwareImageFiles = new List<FirmwareImageFileInfo>();

            lock (m_firmwareImageFilesLocker)
            {
                foreach (var firmwareImage in m_firmwareImageFiles)
                {
                    // Keeps files whose Version is 1 whatever their model, plus files whose
                    // LeadingModelId equals the resolved one. For leading ID 20: Version 1 with
                    // leading ID 30 is kept, Version 2 with leading ID 30 is not, and Version 2
                    // with leading ID 20 is.
                    if (1 == firmwareImage.Version ||
                        (firmwareImage.LeadingModelId == leadingModelId))
                    {
                        firmwareImageFiles.Add(firmwareImage);
                    }
                }
            }

            // A new collection is built per call, so the result does not change when a later
            // Initialize replaces m_firmwareImageFiles.
            return new ReadOnlyCollection<FirmwareImageFileInfo>(firmwareImageFiles);
        }

        #endregion

        #region Model

        public ulong GetLeadingModelIdByName(string modelName)
        {
            return m_deviceModelAdministration.GetLeadingModelIdByName(modelName);
        }

        /// <summary>
        /// Two-step lookup from model ID to model name, then from name to leading model ID, so
        /// model IDs that resolve to the same name give the same leading ID.
        /// </summary>
        public ulong GetLeadingModelId(ulong modelId)
        {
            return m_deviceModelAdministration.GetLeadingModelIdByName(m_deviceModelAdministration.GetModelNameById(modelId));
        }

        /// <summary>
        /// Reads the leading ID stored on the registered logical device, not the model table;
        /// returns 0 if the logical ID is unknown.
        /// </summary>
        public ulong GetLeadingModelIdByLogicalDeviceId(ulong logicalDeviceId)
        {
            ulong leadingModelId = 0;
            lock (m_logicalDevicesByIdLocker)
            {
                if (m_logicalDevicesById.ContainsKey(logicalDeviceId))
                {
                    leadingModelId = m_logicalDevicesById[logicalDeviceId].LeadingModelId;
                }
            }

            return leadingModelId;
        }

        public ulong[] GetModelIdsByModelName(string modelName)
        {
            return m_deviceModelAdministration.GetModelIdsByName(modelName);
        }

        public string GetModelNameByModelId(ulong modelId)
        {
            return m_deviceModelAdministration.GetModelNameById(modelId);
        }
        #endregion

        #region PhysicalDevice Registration/Network

        /// <summary>
        /// Looks up the exact Hostname key only; an IP address matches only if it was stored as a
        /// host name. Returns an empty string when there is no entry.
        /// </summary>
        public string GetDeviceRegistrationType(string hostNameOrIPAddress)
        {
            var strRet = string.Empty;
            lock (m_physicalDevicesByHostNameLocker)
            {
                if (m_physicalDevicesByHostName.ContainsKey(hostNameOrIPAddress))
                {
                    if (null != m_physicalDevicesByHostName[hostNameOrIPAddress])
                    {
                        strRet = m_physicalDevicesByHostName[hostNameOrIPAddress].RegistrationType;
                    }
                }
            }
            return strRet;
        }
        /// <summary>
        /// Same host-name lookup as GetDeviceRegistrationType; 0 means no entry.
        /// </summary>
        public UInt16 GetDevicePort(string hostNameOrIPAddress)
        {
            UInt16 port = 0;
            lock (m_physicalDevicesByHostNameLocker)
            {
                if (m_physicalDevicesByHostName.ContainsKey(hostNameOrIPAddress))
                {
                    if (null != m_physicalDevicesByHostName[hostNameOrIPAddress])
                    {
                        port = m_physicalDevicesByHostName[hostNameOrIPAddress].Port;
                    }
                }
            }
            return port;
        }
        /// <summary>
        /// Same host-name lookup; an empty string means no entry.
        /// </summary>
        public string GetDeviceDomainName(string hostNameOrIPAddress)
        {
            var strRet = string.Empty;
            lock (m_physicalDevicesByHostNameLocker)
            {
                if (m_physicalDevicesByHostName.ContainsKey(hostNameOrIPAddress))
                {
                    if (null != m_physicalDevicesByHostName[hostNameOrIPAddress])
                    {
                        strRet = m_physicalDevicesByHostName[hostNameOrIPAddress].DomainName;
                    }
                }
            }
            return strRet;
        }

        /// <summary>
        /// Tries the exact host-name key first. Otherwise it takes the first entry, in dictionary
        /// enumeration order, whose DeviceName equals the argument (ordinal, case-sensitive).
        /// Returns 0 when neither matches.
        /// </summary>
        public UInt64 GetPhysicalDeviceIdByHostName(string hostName)
        {
            UInt64 deviceId = 0;
            lock (m_physicalDevicesByHostNameLocker)
            {
                if (m_physicalDevicesByHostName.ContainsKey(hostName))
                {
                    deviceId = m_physicalDevicesByHostName[hostName].PhysicalDeviceId;
                }
                else
                {
                    foreach (var physicalDevice in m_physicalDevicesByHostName.Values )
                    {
                        if (physicalDevice.DeviceName.Equals(hostName) )
                        {
                            deviceId = physicalDevice.PhysicalDeviceId;
                            break;
                        }
                    }
                }
            }
            return deviceId;
        }

        #endregion

        #region Private methods

        private void LoadFirmwareImages(ICollection<string> directories, bool bIncludeSubdirs)
        {
            // The model table is rebuilt only from the files found in this pass, so models whose
            // files are gone drop out.
            m_deviceModelAdministration.Clear();

            List<FirmwareImageFileInfo> firmwareImageFiles = new List<FirmwareImageFileInfo>();

            // Local lock for the local list filled concurrently by the load tasks;
            // m_firmwareImageFilesLocker is taken only to publish the finished list.
            object firmwareImageFilesLocker = new object();
            List<Task> listTask = new List<Task>();

            foreach (var directory in directories)
            {
                // Empty and non-existent directory entries are skipped without logging; each
                // remaining directory is searched once for the file pattern.
                if (false == string.IsNullOrEmpty(directory))
                {
                    if (Directory.Exists(directory))
                    {
                        OcfHostInterface.LogInfo("Loading firmware images from {0} {1} sub directories ", directory, bIncludeSubdirs ? "include" : "exclude");
                        try
                        {
                            var fileNames = Directory.GetFiles(directory, "*.capfw", bIncludeSubdirs ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
                            for (var nCounter = 0; nCounter < fileNames.Length; ++nCounter)
                            {
                                // Copied into a per-iteration local so each task's closure loads
                                // its own file.
                                var fileName = fileNames[nCounter];
                                // Each file is loaded on the thread pool. Tasks are only collected
                                // here and awaited together after every directory has been
                                // scanned.
                                listTask.Add(Task.Run(() =>
                                {
                                    try
                                    {
                                        using (FirmwareImageFile firmwareImageFile = FirmwareImageFile.Load(fileName, true))
                                        {
                                            if (null != firmwareImageFile)
                                            {
                                                var firmwareImageHeaders = new List<FirmwareImageHeader>();
                                                List<ulong> modelIds = new List<ulong>();
                                                // The model ID list starts with the file's leading
                                                // model ID and adds each image's ModelId once;
                                                // leading ID 10 with images for 10, 11 and 10 gives
                                                // [10, 11].
                                                modelIds.Add(firmwareImageFile.Header.LeadingModelId);

                                                for (var nImageCounter = 0; nImageCounter < firmwareImageFile.Header.NumberOfImages; ++nImageCounter)
                                                {
                                                    if (false == modelIds.Contains(firmwareImageFile[nImageCounter].Header.ModelId))
                                                    {
                                                        modelIds.Add(firmwareImageFile[nImageCounter].Header.ModelId);
                                                    }
                                                    firmwareImageHeaders.Add(firmwareImageFile[nImageCounter].Header);
                                                }

                                                // Deal with model object
                                                if (false ==
                                                    m_deviceModelAdministration.AddDeviceModel(firmwareImageFile.Header.ModelName, firmwareImageFile.Header.LeadingModelId, new ReadOnlyCollection<ulong>(modelIds), firmwareImageFile.Header.Version))
                                                {
                                                    OcfHostInterface.LogError("Firmware file {0} (model name {1}, leading model ID {2}) contains conflicting information, please check your firmware files",
                                                        firmwareImageFile.Header.FileName,
                                                        firmwareImageFile.Header.ModelName,
                                                        firmwareImageFile.Header.LeadingModelId);
                                                }
                                                // A conflicting model entry is only logged; the file
                                                // is still added to the list.
                                                var newFirmwareInfo = new FirmwareImageFileInfo(
                                                            firmwareImageFile.Header.FileName,
                                                            firmwareImageFile.Header.Version,
                                                            firmwareImageHeaders,
                                                            firmwareImageFile.Header.ModelName,
                                                            firmwareImageFile.Header.ModelVersion,
                                                            firmwareImageFile.Header.ModelDescription,
                                                            firmwareImageFile.Header.LeadingModelId);
                                                // The list is shared by all load tasks, so each add
                                                // goes through the local lock.
                                                lock (firmwareImageFilesLocker)
                                                {
                                                    firmwareImageFiles.Add(newFirmwareInfo);
                                                }
                                            }
                                        }
                                    }
                                    catch (NullReferenceException ex)
                                    {
                                        // Errors from one file are logged and swallowed inside its
                                        // own task, so one unreadable file does not stop the
                                        // others. ArgumentNullException and
                                        // ArgumentOutOfRangeException precede ArgumentException,
                                        // and the IO subtypes precede IOException, because C#
                                        // requires a derived catch before its base.
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (ArgumentNullException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (ArgumentOutOfRangeException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (ArgumentException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (UnauthorizedAccessException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (DirectoryNotFoundException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (PathTooLongException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (NotSupportedException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                    catch (IOException ex)
                                    {
                                        OcfHostInterface.LogError("Failed to load firmware file {0} ({1}). Result {2}", fileName, directory, (ex.InnerException != null) ? ex.InnerException.ToString() : ex.Message);
                                    }
                                }));
                            }
                        }
                        catch (NullReferenceException ex)
                        {
                            // Enumeration errors are logged per directory and the loop moves on;
                            // tasks already queued for earlier directories keep running.
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (ArgumentNullException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (ArgumentOutOfRangeException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (ArgumentException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (UnauthorizedAccessException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (DirectoryNotFoundException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (PathTooLongException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                        catch (IOException ex)
                        {
                            OcfHostInterface.LogError("Failed to load firmware files from {0} ({1}). Result {2}", directory, bIncludeSubdirs, ex.InnerException != null ? ex.InnerException.ToString() : ex.Message);
                        }
                    }
                }
            }

            try
            {
                // Blocks until every load task ends. Each task handles its own file errors, so an
                // AggregateException here carries only exceptions those handlers do not cover. The
                // list is published afterwards with whatever did load.
                Task.WaitAll(listTask.ToArray());
            }
            catch (ObjectDisposedException ex)
            {

                OcfHostInterface.LogError("ObjectDisposedException: Failed to load firmware files. Result {0}", ex.InnerException != null ? ex.InnerException.ToString() : ex.ToString());
            }
            catch (ArgumentNullException ex)
            {
                OcfHostInterface.LogError("ArgumentNullException: Failed to load firmware files. Result {0}", ex.InnerException != null ? ex.InnerException.ToString() : ex.ToString());
            }
            catch (ArgumentException ex)
            {
                OcfHostInterface.LogError("ArgumentException: Failed to load firmware files. Result {0}", ex.InnerException != null ? ex.InnerException.ToString() : ex.ToString());
            }
            catch (AggregateException ex)
            {
                // Only the first inner exception of the aggregate is logged, or the whole
                // exception text if there is none.
                OcfHostInterface.LogError("AggregateException: Failed to load firmware files. Result {0}", ex.InnerException != null ? ex.InnerException.ToString() : ex.ToString());
            }

            lock (m_firmwareImageFilesLocker)
            {
                // The finished list replaces the previous one in a single assignment. Its order
                // follows when each task took the local lock, not the order of files on disk.
                m_firmwareImageFiles = new ReadOnlyCollection<FirmwareImageFileInfo>(firmwareImageFiles);
            }
        }

        /// <summary>
        /// Handles a container's LogicalDeviceDiscoveredPartially. It registers the reported
        /// logical device under its own LogicalDeviceId if that ID is new, maps its physical IDs,
        /// then announces it.
        /// </summary>
        private void OnLogicalDeviceDiscoveredPartially(object sender, LogicalDeviceDiscoveryEventArgs e)
        {
            if (null != m_logicalDevicesById)
            {
                lock (m_logicalDevicesByIdLocker)
                {
                    ulong logicalDeviceId = e.DiscoveredDevice.LogicalDeviceId;

                    // An already registered logical device is left as stored; the announcement
                    // below still fires and carries the stored instance, not e.DiscoveredDevice.
                    if (false == m_logicalDevicesById.ContainsKey(logicalDeviceId))
                    {
                        m_logicalDevicesById.Add(logicalDeviceId, e.DiscoveredDevice);

                        foreach (ulong physicalDeviceId in m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Keys)
                        {
                            lock (m_physicalToLogicalIdLocker)
                            {
                                if (false == m_physicalToLogicalId.ContainsKey(physicalDeviceId))
                                {
                                    m_physicalToLogicalId.Add(physicalDeviceId, logicalDeviceId);
                                }
                            }
                        }
                    }

                    // Now we can advertise the new logical device
                    LogicalDeviceDiscovered?.Invoke(this, new LogicalDeviceDiscoveryEventArgs(true, m_logicalDevicesById[logicalDeviceId]));
                }
            }
        }

        #endregion
    }
}
