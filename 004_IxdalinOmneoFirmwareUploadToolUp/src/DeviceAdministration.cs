/*
 * Keeps a registry of discovered network endpoints, groups them into logical devices for firmware
 * upload, and loads the firmware image files the tool can offer. SetPhysicalDevice and
 * UpdatePhysicalDevice take announcements and store each endpoint by id and host name. They then
 * hand it to a PhysicalDeviceContainer chosen by legacy serial number, and raise
 * LogicalDeviceDiscovered with true when the container reports a new or changed logical device.
 * RemovePhysicalDevice raises the same event with false. Each map has its own lock object, and
 * nested locks are always taken as container map, then logical map, then physical-to-logical map.
 * Initialize should run first, since it builds the image list and the model table that new
 * containers are named from.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.FirmwareImageHandling;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class DeviceAdministration
    {
        #region FIELDS

        /// <summary>
        /// Registration type compared against every announcement. SetPhysicalDevice and
        /// UpdatePhysicalDevice compare with != (case-sensitive), so only an exact match counts as
        /// failsafe. Such an announcement never creates an endpoint in SetPhysicalDevice; it only
        /// rewrites one already stored, and UpdatePhysicalDevice ignores it.
        /// </summary>
        private const string DEVICE_REGISTRATION_TYPE_FAILSAFE = "_dante-safe._udp.";

        /// <summary>
        /// Backing delegate for LogicalDeviceDiscovered. The add and remove accessors swap it
        /// atomically, and the discovery paths invoke it while holding the logical-map lock.
        /// </summary>
        private EventHandler<LogicalDeviceDiscoveryEventArgs> m_onLogicalDeviceDiscovered;

        private DeviceModelAdministration m_deviceModelAdministration;
        /// <summary>
        /// Counter passed to each new PhysicalDeviceContainer. It starts at 1 and is
        /// post-incremented, so the first container gets 1 and the second 2. It changes only inside
        /// the container-map lock, and Teardown does not reset it.
        /// </summary>
        private ulong m_uniqueLogicalDeviceId;
        private object m_physicalDevicesLocker = new object();
        /// <summary>
        /// Endpoints keyed by PhysicalDeviceId, which the string-based SetPhysicalDevice overload
        /// sets to the MAC address; guarded by m_physicalDevicesLocker.
        /// </summary>
        private Dictionary<ulong, PhysicalDevice> m_physicalDevices;

        private object m_logicalDevicesByIdLocker = new object();
        /// <summary>
        /// Logical devices keyed by their container's LogicalDeviceId. Entries are added by
        /// SetPhysicalDevice, UpdatePhysicalDevice and OnLogicalDeviceDiscoveredPartially, and are
        /// removed only by Teardown.
        /// </summary>
        private Dictionary<ulong, LogicalDevice> m_logicalDevicesById;
        private object m_physicalDeviceContainersBySerialNumberLocker = new object();

        /// <summary>
        /// One container per legacy serial number. Endpoints that share a LegacySerialNumber go to
        /// the same container and so end up in one logical device.
        /// </summary>
        private Dictionary<ulong, PhysicalDeviceContainer> m_physicalDeviceContainersBySerialNumber;
        private object m_physicalToLogicalIdLocker = new object();

        /// <summary>
        /// Physical device id to logical device id. An entry is only ever added when missing, never
        /// overwritten, so an endpoint stays mapped to the first logical device that claimed it
        /// until Teardown.
        /// </summary>
        private Dictionary<ulong, ulong> m_physicalToLogicalId;
        private object m_physicalDevicesByHostNameLocker = new object();

        /// <summary>
        /// Endpoints keyed by Hostname. Used by the host-name getters and by
        /// GetPhysicalDeviceIdByHostName, which also falls back to matching DeviceName over these
        /// values.
        /// </summary>
        private Dictionary<string, PhysicalDevice> m_physicalDevicesByHostName;
        private object m_firmwareImageFilesLocker = new object();

        /// <summary>
        /// Firmware list published by LoadFirmwareImages; null until Initialize runs. The reference
        /// is replaced whole rather than edited, so a caller holding a collection from
        /// AvailableFirmware keeps a stable snapshot.
        /// </summary>
        private ReadOnlyCollection<FirmwareImageFileInfo> m_firmwareImageFiles;

        #endregion



        #region EVENTS

        /// <summary>
        /// Subscriptions use a lock-free compare-and-swap loop. It builds the combined delegate
        /// from the value it read and stores it only if the field still holds that value; otherwise
        /// it retries against the newer value. A concurrent add or remove therefore cannot be lost.
        /// </summary>
        public event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscovered
        {
            add
            {
                EventHandler<LogicalDeviceDiscoveryEventArgs> prevHandler;
                EventHandler<LogicalDeviceDiscoveryEventArgs> currHandler = m_onLogicalDeviceDiscovered;

                do
                {
                    prevHandler = currHandler;
                    EventHandler<LogicalDeviceDiscoveryEventArgs> newHandler = (EventHandler<LogicalDeviceDiscoveryEventArgs>)(Delegate.Combine(prevHandler, value));
                    currHandler = System.Threading.Interlocked.CompareExchange<EventHandler<LogicalDeviceDiscoveryEventArgs>>(ref m_onLogicalDeviceDiscovered, newHandler, prevHandler);

                } while (currHandler != prevHandler);
            }
            remove
            {
                EventHandler<LogicalDeviceDiscoveryEventArgs> prevHandler;
                EventHandler<LogicalDeviceDiscoveryEventArgs> currHandler = m_onLogicalDeviceDiscovered;

                do
                {
                    prevHandler = currHandler;
                    // Removing a handler that was never added gives back the same delegate, so the
                    // swap succeeds on the first pass and nothing changes.
                    EventHandler<LogicalDeviceDiscoveryEventArgs> newHandler = (EventHandler<LogicalDeviceDiscoveryEventArgs>)(Delegate.Remove(prevHandler, value));
                    currHandler = System.Threading.Interlocked.CompareExchange<EventHandler<LogicalDeviceDiscoveryEventArgs>>(ref m_onLogicalDeviceDiscovered, newHandler, prevHandler);

                } while (currHandler != prevHandler);
            }
        }
        #endregion


        #region CONSTRUCTOR

        /// <summary>
        /// Creates empty maps and an empty model table; the firmware list stays null until
        /// Initialize.
        /// </summary>
        public DeviceAdministration()
        {
            m_uniqueLogicalDeviceId = 1;
            m_logicalDevicesById = new Dictionary<ulong, LogicalDevice>();

            m_physicalDevices = new Dictionary<ulong, PhysicalDevice>();
            m_deviceModelAdministration = new DeviceModelAdministration();
            m_physicalToLogicalId = new Dictionary<ulong, ulong>();
            m_physicalDevicesByHostName = new Dictionary<string, PhysicalDevice>();
            m_physicalDeviceContainersBySerialNumber = new Dictionary<ulong, PhysicalDeviceContainer>();
        }
        #endregion


        #region PROPERTIES

        /// <summary>
        /// Returns the list from the last Initialize without taking the firmware lock; null before
        /// the first call.
        /// </summary>
        public ReadOnlyCollection<FirmwareImageFileInfo> AvailableFirmware
        {
            get { return m_firmwareImageFiles; }
        }
        #endregion


        #region METHODS

        /// <summary>
        /// Scans the given directories and rebuilds the model table. Calling it again replaces both
        /// the model table and the firmware list with the results of the new scan.
        /// </summary>
        public void Initialize(ICollection<string> firmwareDirectories, bool bIncludeSubdirectories)
        {
            LoadFirmwareImages(firmwareDirectories, bIncludeSubdirectories);
        }

        /// <summary>
        /// Empties every map, each under its own lock and one after another, so the maps are not
        /// cleared as one atomic step. Containers are disposed before their map is cleared. The
        /// model table is cleared too, but the firmware list and the id counter are kept;
        /// Initialize rebuilds the model table.
        /// </summary>
        public void Teardown()
        {
            bool bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bLocked);
                if (m_logicalDevicesById != null)
                {
                    m_logicalDevicesById.Clear();
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker);
            }

            bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesLocker, ref bLocked);
                if (m_physicalDevices != null)
                {
                    m_physicalDevices.Clear();
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesLocker);
            }

            if (m_deviceModelAdministration != null)
            {
                m_deviceModelAdministration.Clear();
            }

            bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalToLogicalIdLocker, ref bLocked);
                if (m_physicalToLogicalId != null)
                {
                    m_physicalToLogicalId.Clear();
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalToLogicalIdLocker);
            }

            bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);
                if (m_physicalDevicesByHostName != null)
                {
                    m_physicalDevicesByHostName.Clear();
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker);
            }

            bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalDeviceContainersBySerialNumberLocker, ref bLocked);
                if (m_physicalDeviceContainersBySerialNumber != null)
                {
                    foreach (PhysicalDeviceContainer physicalDeviceContainer in m_physicalDeviceContainersBySerialNumber.Values)
                    {
                        physicalDeviceContainer.Dispose();
                    }

                    m_physicalDeviceContainersBySerialNumber.Clear();
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalDeviceContainersBySerialNumberLocker);
            }
        }

        /// <summary>
        /// Builds a PhysicalDevice with the MAC address as its id, so repeated announcements from
        /// one MAC update a single entry.
        /// </summary>
        public void SetPhysicalDevice(string hostName, ushort port, string deviceName, uint modelId, string serialNumber, ulong legacySerialNumber, string userInventoryCode, string role, string ipAddress, ulong macAddress, string registrationType, string domainName, ReadOnlyCollection<OcaVersion> versions, FirmwareUploadConnectionStatus status)
        {
            ulong id = macAddress;

            PhysicalDevice physicalDevice = new PhysicalDevice(id, hostName, port, deviceName, modelId, serialNumber, legacySerialNumber, userInventoryCode, role, ipAddress, macAddress, registrationType, domainName, versions, status);
            SetPhysicalDevice(physicalDevice);
        }

        /// <summary>
        /// Stores or updates one endpoint and feeds it into the logical-device grouping. Step one,
        /// under the endpoint lock, decides whether to go on. A new non-failsafe endpoint is added,
        /// a failsafe one with an unknown id is dropped, and any known id always proceeds. Step two
        /// updates the host-name map and finds or creates the container for the legacy serial
        /// number. When the container reports a change, it registers or updates the logical device
        /// and raises LogicalDeviceDiscovered with true.
        /// </summary>
        public void SetPhysicalDevice(PhysicalDevice physicalDevice)
        {
            bool proceed = false;

            if (m_physicalDevices != null)
            {
                bool bLocked = false;

                try
                {
                    System.Threading.Monitor.Enter(m_physicalDevicesLocker, ref bLocked);

                    if (!m_physicalDevices.ContainsKey(physicalDevice.PhysicalDeviceId))
                    {
                        // A failsafe announcement for an endpoint not yet seen is ignored: nothing
                        // is stored and proceed stays false.
                        if (DEVICE_REGISTRATION_TYPE_FAILSAFE != physicalDevice.RegistrationType)
                        {
                            m_physicalDevices.Add(physicalDevice.PhysicalDeviceId, physicalDevice);
                            proceed = true;
                        }
                    }
                    else
                    {
                        if (DEVICE_REGISTRATION_TYPE_FAILSAFE != physicalDevice.RegistrationType)
                        {
                            // A normal announcement for a known id replaces the stored endpoint
                            // whole.
                            m_physicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                        }
                        else
                        {
                            // For a failsafe announcement of a known endpoint, the identity fields
                            // come from the stored entry: host name, port, name, model, both
                            // serial numbers, inventory code and MAC. IP address, registration
                            // type and domain name come from the announcement. Role becomes
                            // "Failsafe", versions null and status Incompatible. Keeping the
                            // stored host name makes the host-name map below update the same key.
                            PhysicalDevice modifiedPhysicalDevice = new PhysicalDevice(physicalDevice.PhysicalDeviceId, m_physicalDevices[physicalDevice.PhysicalDeviceId].Hostname, m_physicalDevices[physicalDevice.PhysicalDeviceId].Port, m_physicalDevices[physicalDevice.PhysicalDeviceId].DeviceName, m_physicalDevices[physicalDevice.PhysicalDeviceId].ModelId, m_physicalDevices[physicalDevice.PhysicalDeviceId].SerialNumber, m_physicalDevices[physicalDevice.PhysicalDeviceId].LegacySerialNumber, m_physicalDevices[physicalDevice.PhysicalDeviceId].UserInventoryCode, "Failsafe", physicalDevice.IPAddress, m_physicalDevices[physicalDevice.PhysicalDeviceId].MACaddress, physicalDevice.RegistrationType, physicalDevice.DomainName, null, FirmwareUploadConnectionStatus.Incompatible);
                            physicalDevice = modifiedPhysicalDevice;

                            m_physicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                        }

                        proceed = true;
                    }
                }
                finally
                {
                    if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesLocker);
                }
            }

            // Everything from here runs after the endpoint lock was released; physicalDevice may
            // now be the rebuilt failsafe entry rather than the argument.
            if (proceed)
            {
                if (m_physicalDevicesByHostName != null)
                {
                    bool bLocked = false;

                    try
                    {
                        System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);

                        // Adds or overwrites by host name. An endpoint announced under a new host
                        // name gets a second key; the old key is not removed here.
                        if (m_physicalDevicesByHostName.ContainsKey(physicalDevice.Hostname))
                        {
                            m_physicalDevicesByHostName[physicalDevice.Hostname] = physicalDevice;
                        }
                        else
                        {
                            m_physicalDevicesByHostName.Add(physicalDevice.Hostname, physicalDevice);
                        }
                    }
                    finally
                    {
                        if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker);
                    }
                }

                if (m_physicalDeviceContainersBySerialNumber != null)
                {
                    bool bLocked = false;

                    try
                    {
                        System.Threading.Monitor.Enter(m_physicalDeviceContainersBySerialNumberLocker, ref bLocked);

                        // The first endpoint seen for a legacy serial number creates its
                        // container. Example: the first serial, 500, gets id 1 and the counter
                        // moves to 2. A later endpoint with serial 500 reuses that container,
                        // while one with serial 600 gets id 2.
                        if (!m_physicalDeviceContainersBySerialNumber.ContainsKey(physicalDevice.LegacySerialNumber))
                        {
                            ulong uniqueDeviceID = m_uniqueLogicalDeviceId++;
                            // The model id is turned into a name through the model table that
                            // LoadFirmwareImages built. That name then yields every model id
                            // registered under it and its leading id, both given to the container.
                            string modelName = m_deviceModelAdministration.GetModelNameById(physicalDevice.ModelId);
                            ulong[] deviceModelIds = m_deviceModelAdministration.GetModelIdsByName(modelName);

                            PhysicalDeviceContainer newPhysicalDeviceContainer = new PhysicalDeviceContainer(uniqueDeviceID, physicalDevice.SerialNumber, modelName, deviceModelIds, m_deviceModelAdministration.GetLeadingModelIdByName(modelName));

                            // Last chance to handle partially discovered device.
                            newPhysicalDeviceContainer.LogicalDeviceDiscoveredPartially += OnLogicalDeviceDiscoveredPartially;

                            m_physicalDeviceContainersBySerialNumber.Add(physicalDevice.LegacySerialNumber, newPhysicalDeviceContainer);
                        }

                        // a new device has been added/modified
                        if (m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].AddDevice(physicalDevice) || FirmwareUploadConnectionStatus.Fsu == physicalDevice.DeviceConnectionStatus || FirmwareUploadConnectionStatus.Fsd == physicalDevice.DeviceConnectionStatus)
                        {
                            if (m_logicalDevicesById != null)
                            {
                                bool bForceLocked = false;
                                try
                                {
                                    // Lock nesting here is container map, then logical map, then
                                    // physical-to-logical map. The other methods that nest these
                                    // locks use the same order.
                                    System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bForceLocked);

                                    // The logical map is keyed by the container's LogicalDeviceId,
                                    // read back from the container rather than taken from the
                                    // counter.
                                    ulong logicalDeviceId = m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDeviceId;

                                    // First time this logical id is seen: the container's
                                    // LogicalDevice is registered.
                                    if (!m_logicalDevicesById.ContainsKey(logicalDeviceId))
                                    {
                                        m_logicalDevicesById.Add(logicalDeviceId, m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDevice);

                                        // Maps every endpoint already in the new logical device to
                                        // its id. Endpoints added to an existing logical device
                                        // later are mapped in the else branch.
                                        foreach (ulong usedPhysicalDeviceId in m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Keys)
                                        {
                                            bool bLocked2 = false;
                                            try
                                            {
                                                System.Threading.Monitor.Enter(m_physicalToLogicalIdLocker, ref bLocked2);
                                                if (!m_physicalToLogicalId.ContainsKey(usedPhysicalDeviceId))
                                                {
                                                    m_physicalToLogicalId.Add(usedPhysicalDeviceId, logicalDeviceId);
                                                }
                                            }
                                            finally
                                            {
                                                if (bLocked2) { System.Threading.Monitor.Exit(m_physicalToLogicalIdLocker); }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // The endpoint joins a logical device that is already
                                        // registered. Its id is mapped, then added to or replaced
                                        // in that device's endpoint table, so the event below
                                        // carries the newest endpoint data.
                                        bool bLocked2 = false;
                                        try
                                        {
                                            System.Threading.Monitor.Enter(m_physicalToLogicalIdLocker, ref bLocked2);
                                            if (!m_physicalToLogicalId.ContainsKey(physicalDevice.PhysicalDeviceId))
                                            {
                                                m_physicalToLogicalId.Add(physicalDevice.PhysicalDeviceId, logicalDeviceId);
                                            }
                                        }
                                        finally
                                        {
                                            if (bLocked2) { System.Threading.Monitor.Exit(m_physicalToLogicalIdLocker); }
                                        }

                                        if (!m_logicalDevicesById[logicalDeviceId].PhysicalDevices
                                                        .ContainsKey(physicalDevice.PhysicalDeviceId))
                                        {
                                            m_logicalDevicesById[logicalDeviceId].PhysicalDevices
                                                        .Add(physicalDevice.PhysicalDeviceId, physicalDevice);
                                        }
                                        else
                                        {
                                            m_logicalDevicesById[logicalDeviceId].PhysicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                                        }
                                    }

                                    // Handlers run synchronously while the logical-map and
                                    // container-map locks are still held; true reports the logical
                                    // device as present.
                                    if (m_onLogicalDeviceDiscovered != null)
                                    {
                                        m_onLogicalDeviceDiscovered(this, new LogicalDeviceDiscoveryEventArgs(true, m_logicalDevicesById[logicalDeviceId]));
                                    }
                                }
                                finally
                                {
                                    if (bForceLocked)
                                    {
                                        System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker);
                                    }
                                }
                            }
                        }
                    }
                    finally
                    {
                        if (bLocked) { System.Threading.Monitor.Exit(m_physicalDeviceContainersBySerialNumberLocker); }
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites the network-facing fields of a stored endpoint: host name, IP, port, device
        /// name, registration type and domain name. Model, serial numbers, inventory code, role,
        /// MAC, versions and status are kept. An unknown id or a failsafe registration type changes
        /// nothing and raises no event. Otherwise the host-name map and container are updated as in
        /// SetPhysicalDevice, but no container is created, so one must already exist for the
        /// endpoint's legacy serial number.
        /// </summary>
        public void UpdatePhysicalDevice(ulong physicalDeviceId, string hostName, string ipAddress, ushort port, string deviceName, string registrationType, string domainName)
        {
            bool proceed = false;

            PhysicalDevice physicalDevice = null;
            if (m_physicalDevices != null)
            {
                bool bLocked = false;

                try
                {
                    System.Threading.Monitor.Enter(m_physicalDevicesLocker, ref bLocked);

                    if (m_physicalDevices.ContainsKey(physicalDeviceId))
                    {
                        physicalDevice = m_physicalDevices[physicalDeviceId];
                        if (DEVICE_REGISTRATION_TYPE_FAILSAFE != registrationType)
                        {
                            // A new PhysicalDevice is built instead of editing the stored one, so
                            // code holding the previous instance keeps its old values.
                            PhysicalDevice modifiedPhysicalDevice = new PhysicalDevice(physicalDeviceId, hostName, port, deviceName, m_physicalDevices[physicalDeviceId].ModelId, m_physicalDevices[physicalDeviceId].SerialNumber, m_physicalDevices[physicalDeviceId].LegacySerialNumber, m_physicalDevices[physicalDeviceId].UserInventoryCode, m_physicalDevices[physicalDeviceId].Role, ipAddress, m_physicalDevices[physicalDeviceId].MACaddress, registrationType, domainName, m_physicalDevices[physicalDeviceId].Versions, m_physicalDevices[physicalDeviceId].DeviceConnectionStatus);
                            physicalDevice = modifiedPhysicalDevice;

                            m_physicalDevices[physicalDeviceId] = physicalDevice;
                            proceed = true;
                        }
                    }
                }
                finally
                {
                    if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesLocker);
                }

                if (proceed && physicalDevice != null)
                {
                    if (m_physicalDevicesByHostName != null)
                    {
                        // Same host-name upsert as in SetPhysicalDevice.
                        bLocked = false;

                        try
                        {
                            System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);

                            if (m_physicalDevicesByHostName.ContainsKey(physicalDevice.Hostname))
                            {
                                m_physicalDevicesByHostName[physicalDevice.Hostname] = physicalDevice;
                            }
                            else
                            {
                                m_physicalDevicesByHostName.Add(physicalDevice.Hostname, physicalDevice);
                            }
                        }
                        finally
                        {
                            if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker);
                        }
                    }

                    if (m_physicalDeviceContainersBySerialNumber != null)
                    {
                        bLocked = false;

                        try
                        {
                            System.Threading.Monitor.Enter(m_physicalDeviceContainersBySerialNumberLocker, ref bLocked);

                            // a new device has been added/modified
                            if (m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].AddDevice(physicalDevice))
                            {
                                if (m_logicalDevicesById != null)
                                {
                                    bool bForceLocked = false;
                                    try
                                    {
                                        System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bForceLocked);

                                        ulong logicalDeviceId = m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDeviceId;

                                        if (!m_logicalDevicesById.ContainsKey(logicalDeviceId))
                                        {
                                            m_logicalDevicesById.Add(logicalDeviceId, m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber].LogicalDevice);

                                            foreach (ulong usedPhysicalDeviceId in m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Keys)
                                            {
                                                bool bLocked2 = false;
                                                try
                                                {
                                                    System.Threading.Monitor.Enter(m_physicalToLogicalIdLocker, ref bLocked2);

                                                    if (!m_physicalToLogicalId.ContainsKey(usedPhysicalDeviceId))
                                                    {
                                                        m_physicalToLogicalId.Add(usedPhysicalDeviceId, logicalDeviceId);
                                                    }
                                                }
                                                finally
                                                {
                                                    if (bLocked2) { System.Threading.Monitor.Exit(m_physicalToLogicalIdLocker); }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // For a logical device that is already registered,
                                            // only its endpoint table is refreshed; the
                                            // physical-to-logical map is not touched in this
                                            // branch.
                                            if (!m_logicalDevicesById[logicalDeviceId].PhysicalDevices
                                                        .ContainsKey(physicalDevice.PhysicalDeviceId))
                                            {
                                                m_logicalDevicesById[logicalDeviceId].PhysicalDevices
                                                            .Add(physicalDevice.PhysicalDeviceId, physicalDevice);
                                            }
                                            else
                                            {
                                                m_logicalDevicesById[logicalDeviceId].PhysicalDevices[physicalDevice.PhysicalDeviceId] = physicalDevice;
                                            }
                                        }

                                        // Raised while the logical-map and container-map locks are
                                        // held, as in SetPhysicalDevice.
                                        if (m_onLogicalDeviceDiscovered != null)
                                        {
                                            m_onLogicalDeviceDiscovered(this, new LogicalDeviceDiscoveryEventArgs(true, m_logicalDevicesById[logicalDeviceId]));
                                        }
                                    }
                                    finally
                                    {
                                        if (bForceLocked)
                                        {
                                            System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker);
                                        }
                                    }
                                }
                            }
                        }
                        finally
                        {
                            if (bLocked) { System.Threading.Monitor.Exit(m_physicalDeviceContainersBySerialNumberLocker); }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Handles a withdrawn announcement. The host name, or failing that a device name, is
        /// resolved to an id. The request is acted on only if the stored registration type matches
        /// ignoring case, so a withdrawal under a different type than the stored one is ignored. No
        /// map is changed; the method only raises LogicalDeviceDiscovered with false for the
        /// logical device the endpoint belongs to.
        /// </summary>
        public void RemovePhysicalDevice(string hostName, string registrationType)
        {
            ulong physicalDeviceId = GetPhysicalDeviceIdByHostName(hostName);

            PhysicalDevice physicalDevice = null;
            // 0 is the not-found result of GetPhysicalDeviceIdByHostName.
            if (0 != physicalDeviceId)
            {
                bool bLocked = false;

                try
                {
                    System.Threading.Monitor.Enter(m_physicalDevicesLocker, ref bLocked);

                    if (m_physicalDevices != null && m_physicalDevices.ContainsKey(physicalDeviceId))
                    {
                        physicalDevice = m_physicalDevices[physicalDeviceId];
                    }
                }
                finally
                {
                    if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesLocker);
                }
            }

            if (physicalDevice != null)
            {
                if (physicalDevice.RegistrationType.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    PhysicalDeviceContainer physicalDeviceContainer = null;
                    if (physicalDevice != null && m_physicalDeviceContainersBySerialNumber != null)
                    {
                        bool bLocked = false;

                        try
                        {
                            System.Threading.Monitor.Enter(m_physicalDeviceContainersBySerialNumberLocker, ref bLocked);

                            // Needs a non-empty SerialNumber as well as a container keyed by
                            // LegacySerialNumber; otherwise no event is raised.
                            if (!string.IsNullOrEmpty(physicalDevice.SerialNumber) && m_physicalDeviceContainersBySerialNumber.ContainsKey(physicalDevice.LegacySerialNumber))
                            {
                                physicalDeviceContainer = m_physicalDeviceContainersBySerialNumber[physicalDevice.LegacySerialNumber];
                            }
                        }
                        finally
                        {
                            if (bLocked) System.Threading.Monitor.Exit(m_physicalDeviceContainersBySerialNumberLocker);
                        }
                    }

                    if (physicalDeviceContainer != null)
                    {
                        LogicalDevice logicalDevice = null;
                        bool bLocked = false;

                        try
                        {
                            System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bLocked);

                            if (m_logicalDevicesById.ContainsKey(physicalDeviceContainer.LogicalDeviceId))
                            {
                                logicalDevice = m_logicalDevicesById[physicalDeviceContainer.LogicalDeviceId];
                            }
                        }
                        finally
                        {
                            if (bLocked) System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker);
                        }

                        // Here the event is raised after every lock has been released, unlike the
                        // discovery paths.
                        if (logicalDevice != null)
                        {
                            if (m_onLogicalDeviceDiscovered != null)
                            {
                                m_onLogicalDeviceDiscovered(this, new LogicalDeviceDiscoveryEventArgs(false, logicalDevice));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns 0 when the endpoint has never been mapped; the logical id counter starts at 1.
        /// </summary>
        public ulong GetLogicalDeviceIdByPhysicalId(ulong physicalDeviceId)
        {
            ulong logicalDeviceId = 0;

            bool bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalToLogicalIdLocker, ref bLocked);

                if (m_physicalToLogicalId.ContainsKey(physicalDeviceId))
                {
                    logicalDeviceId = m_physicalToLogicalId[physicalDeviceId];
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalToLogicalIdLocker);
            }

            return logicalDeviceId;
        }

        /// <summary>
        /// Returns the stored LogicalDevice itself, or null for an unknown id. Callers share the
        /// object whose endpoint table SetPhysicalDevice and UpdatePhysicalDevice later modify.
        /// </summary>
        public LogicalDevice GetLogicalDevice(ulong logicalDeviceId)
        {
            LogicalDevice logicalDevice = null;

            bool bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bLocked);

                if (m_logicalDevicesById.ContainsKey(logicalDeviceId))
                {
                    logicalDevice = m_logicalDevicesById[logicalDeviceId];
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker);
            }

            return logicalDevice;
        }

        /// <summary>
        /// Returns the result of Copy() on the stored endpoint rather than the stored reference, or
        /// null for an unknown id.
        /// </summary>
        public PhysicalDevice GetPhysicalDevice(ulong physicalDeviceId)
        {
            PhysicalDevice physicalDevice = null;

            bool bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesLocker, ref bLocked);

                if (m_physicalDevices.ContainsKey(physicalDeviceId))
                {
                    physicalDevice = m_physicalDevices[physicalDeviceId].Copy();
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesLocker);
            }

            return physicalDevice;
        }

        /// <summary>
        /// Returns files whose LeadingModelId equals the leading id for modelName, plus every file
        /// with Version 1 regardless of model. Example: if modelName resolves to leading id 7, the
        /// result holds files with leading id 7 and all Version 1 files. Initialize must have run,
        /// since the loop reads the list it sets.
        /// </summary>
        public ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmwareByModel(string modelName)
        {
            ulong leadingModelId = GetLeadingModelIdByName(modelName);

            List<FirmwareImageFileInfo> firmwareImageFiles = new List<FirmwareImageFileInfo>();

            bool bLocked = false;
            try
            {
                System.Threading.Monitor.Enter(m_firmwareImageFilesLocker, ref bLocked);

                foreach (FirmwareImageFileInfo imageFile in m_firmwareImageFiles)
                {
                    if ((1 == imageFile.Version) || (imageFile.LeadingModelId == leadingModelId))
                    {
                        firmwareImageFiles.Add(imageFile);
                    }
                }
            }
            finally
            {
                if (bLocked) { System.Threading.Monitor.Exit(m_firmwareImageFilesLocker); }
            }

            return new ReadOnlyCollection<FirmwareImageFileInfo>(firmwareImageFiles);
        }

        public ulong GetLeadingModelIdByName(string modelName)
        {
            return m_deviceModelAdministration.GetLeadingModelIdByName(modelName);
        }

        /// <summary>
        /// Goes from model id to model name to leading model id, so any id registered under a name
        /// maps to that name's leading id.
        /// </summary>
        public ulong GetLeadingModelId(ulong modelId)
        {
            return m_deviceModelAdministration.GetLeadingModelIdByName(m_deviceModelAdministration.GetModelNameById(modelId));
        }

        /// <summary>
        /// Reads the leading id stored on the logical device; 0 when the id is unknown.
        /// </summary>
        public ulong GetLeadingModelIdByLogicalDeviceId(ulong logicalDeviceId)
        {
            ulong leadingModelId = 0;

            bool bLocked = false;
            try
            {
                System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bLocked);

                if (m_logicalDevicesById.ContainsKey(logicalDeviceId))
                {
                    leadingModelId = m_logicalDevicesById[logicalDeviceId].LeadingModelId;
                }
            }
            finally
            {
                if (bLocked) { System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker); }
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

        /// <summary>
        /// Exact key lookup in the host-name map; string.Empty when the key is absent or its entry
        /// is null.
        /// </summary>
        public string GetDeviceRegistrationType(string hostNameOrIPAddress)
        {
            string registrationType = string.Empty;

            bool bLocked = false;
            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);

                if (m_physicalDevicesByHostName.ContainsKey(hostNameOrIPAddress) && m_physicalDevicesByHostName[hostNameOrIPAddress] != null)
                {
                    registrationType = m_physicalDevicesByHostName[hostNameOrIPAddress].RegistrationType;
                }
            }
            finally
            {
                if (bLocked) { System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker); }
            }

            return registrationType;
        }

        /// <summary>
        /// Same lookup as GetDeviceRegistrationType; 0 when not found.
        /// </summary>
        public ushort GetDevicePort(string hostNameOrIPAddress)
        {
            ushort port = 0;

            bool bLocked = false;
            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);

                if (m_physicalDevicesByHostName.ContainsKey(hostNameOrIPAddress) &&
                    m_physicalDevicesByHostName[hostNameOrIPAddress] != null)
                {
                    port = m_physicalDevicesByHostName[hostNameOrIPAddress].Port;
                }
            }
            finally
            {
                if (bLocked)
                {
                    System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker);
                }
            }

            return port;
        }

        /// <summary>
        /// Same lookup; string.Empty when not found.
        /// </summary>
        public string GetDeviceDomainName(string hostNameOrIPAddress)
        {
            string domainName = string.Empty;
            bool bLocked = false;
            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);

                if (m_physicalDevicesByHostName.ContainsKey(hostNameOrIPAddress) && m_physicalDevicesByHostName[hostNameOrIPAddress] != null)
                {
                    domainName = m_physicalDevicesByHostName[hostNameOrIPAddress].DomainName;
                }
            }
            finally
            {
                if (bLocked) { System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker); }
            }

            return domainName;
        }

        /// <summary>
        /// Tries the host-name key first, then scans for an endpoint whose DeviceName equals the
        /// argument (case-sensitive) and takes the first match in dictionary order. Example:
        /// "stage-left" that is not a key but is some endpoint's DeviceName returns that endpoint's
        /// id. Returns 0 when neither matches.
        /// </summary>
        public ulong GetPhysicalDeviceIdByHostName(string hostName)
        {
            ulong physicalDeviceId = 0;

            bool bLocked = false;

            try
            {
                System.Threading.Monitor.Enter(m_physicalDevicesByHostNameLocker, ref bLocked);

                // Search using hostname
                if (m_physicalDevicesByHostName.ContainsKey(hostName))
                {
                    physicalDeviceId = m_physicalDevicesByHostName[hostName].PhysicalDeviceId;
                }

                // If nothing found search using device name instead
                else
                {
                    foreach (PhysicalDevice physicalDev in m_physicalDevicesByHostName.Values)
                    {
                        if (physicalDev.DeviceName.Equals(hostName))
                        {
                            physicalDeviceId = physicalDev.PhysicalDeviceId;
                            break;
                        }
                    }
                }
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_physicalDevicesByHostNameLocker);
            }

            return physicalDeviceId;
        }
        #endregion

        #region PRIVATE METHODS

        /// <summary>
        /// Clears the model table, then scans each directory for *.capfw files. Each file becomes a
        /// FirmwareImageFileInfo and registers its model. The list is built locally and published
        /// only at the end, so readers see the old list or the new one, never a partial one.
        /// </summary>
        private void LoadFirmwareImages(ICollection<string> directories, bool bIncludeSubdirs)
        {
            m_deviceModelAdministration.Clear();

            List<FirmwareImageFileInfo> firmwareImageFiles = new List<FirmwareImageFileInfo>();
            foreach (string dir in directories)
            {
                // Empty entries and directories that do not exist are skipped without a log entry.
                if (!string.IsNullOrEmpty(dir) && Directory.Exists(dir))
                {
                    OcfHostInterface.LogInfo("Loading firmware images from {0} {1} sub directories ", dir, bIncludeSubdirs ? "include" : "exclude");

                    try
                    {
                        // Get a list of firmware files within directory. Search top directory or sub directories.
                        var fwFiles = Directory.GetFiles(dir, "*.capfw", (bIncludeSubdirs ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly));

                        foreach (string fileName in fwFiles)
                        {
                            // A null result from Load skips the file without logging.
                            var firmwareFile = FirmwareImageFile.Load(fileName, true);
                            if (firmwareFile != null)
                            {
                                List<FirmwareImageHeader> firmwareHeaders = new List<FirmwareImageHeader>();

                                // Model ids the file covers: its leading id first, then each
                                // image's header model id once. Example: leading id 10 with images
                                // for 10, 11 and 11 gives [10, 11], while all three headers are
                                // kept.
                                List<ulong> knownModelIds = new List<ulong>();
                                knownModelIds.Add(firmwareFile.LeadingModelId);
                                for (int i = 0; i < firmwareFile.NumberOfImages; i++)
                                {
                                    if (!knownModelIds.Contains(firmwareFile[i].Header.ModelId))
                                    {
                                        knownModelIds.Add(firmwareFile[i].Header.ModelId);
                                    }

                                    firmwareHeaders.Add(firmwareFile[i].Header);
                                }

                                // A false result is only logged; the file is still added to the
                                // list below.
                                if (!m_deviceModelAdministration.AddDeviceModel(firmwareFile.ModelName, firmwareFile.LeadingModelId, new ReadOnlyCollection<ulong>(knownModelIds), firmwareFile.Version))
                                {
                                    OcfHostInterface.LogError("Firmware file {0} (model name {1}, leading model ID {2}) contains conflicting information, please check your firmware files", firmwareFile.FileName, firmwareFile.ModelName, firmwareFile.LeadingModelId);
                                }

                                firmwareImageFiles.Add(new FirmwareImageFileInfo(firmwareFile.FileName, firmwareFile.Version, firmwareHeaders, firmwareFile.ModelName, firmwareFile.ModelVersion, firmwareFile.ModelDescription, firmwareFile.LeadingModelId));
                                firmwareFile.Dispose();
                            }
                        }
                    }
                    // If any of these exceptions fail silently (and log the error) - 
                    //  we don't want a single directory error to prevent ALL firmware being loaded 
                    //  (especially when crawling sub-dirs)
                    catch (ArgumentNullException ex)
                    {
                        // ArgumentNullException and ArgumentOutOfRangeException are caught before
                        // ArgumentException, and DirectoryNotFoundException and
                        // PathTooLongException before IOException, because C# rejects a catch
                        // placed after one for its base type. Any of these stops the rest of this
                        // directory but not the others. Other exception types propagate out of
                        // Initialize.
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                    catch (ArgumentOutOfRangeException ex)
                    {
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                    catch (ArgumentException ex)
                    {
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                    catch (UnauthorizedAccessException ex)
                    {
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                    catch (DirectoryNotFoundException ex)
                    {
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                    catch (PathTooLongException ex)
                    {
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                    catch (IOException ex)
                    {
                        OcfHostInterface.LogError("Failed to load firmwarware files from {0} ({1}). Result {2}", dir, bIncludeSubdirs, ex.Message);
                    }
                }
            }

            bool bLocked = false;
            try
            {
                // Published under the lock that GetAvailableFirmwareByModel takes, by swapping the
                // reference rather than editing the contents.
                System.Threading.Monitor.Enter(m_firmwareImageFilesLocker, ref bLocked);
                m_firmwareImageFiles = new ReadOnlyCollection<FirmwareImageFileInfo>(firmwareImageFiles);
            }
            finally
            {
                if (bLocked) System.Threading.Monitor.Exit(m_firmwareImageFilesLocker);
            }
        }
        #endregion


        #region EVENT HANDLERS

        /// <summary>
        /// Runs when a container signals a partially discovered logical device (subscribed in
        /// SetPhysicalDevice). If the id is new, it registers the device and maps its endpoints. It
        /// then raises LogicalDeviceDiscovered with true whether or not the device was new. Locks
        /// are nested as logical map, then physical-to-logical map, matching the other paths.
        /// </summary>
        private void OnLogicalDeviceDiscoveredPartially(object sender, LogicalDeviceDiscoveryEventArgs e)
        {
            if (m_logicalDevicesById != null)
            {
                bool bLocked = false;
                try
                {
                    System.Threading.Monitor.Enter(m_logicalDevicesByIdLocker, ref bLocked);

                    ulong logicalDeviceId = e.DiscoveredDevice.LogicalDeviceId;

                    if (!m_logicalDevicesById.ContainsKey(logicalDeviceId))
                    {
                        m_logicalDevicesById.Add(logicalDeviceId, e.DiscoveredDevice);

                        // Endpoints already mapped to a logical device keep that first mapping.
                        foreach (ulong usedPhysicalDeviceId in m_logicalDevicesById[logicalDeviceId].PhysicalDevices.Keys)
                        {
                            bool bLocked2 = false;
                            try
                            {
                                System.Threading.Monitor.Enter(m_physicalToLogicalIdLocker, ref bLocked2);
                                if (!m_physicalToLogicalId.ContainsKey(usedPhysicalDeviceId))
                                {
                                    m_physicalToLogicalId.Add(usedPhysicalDeviceId, logicalDeviceId);
                                }
                            }
                            finally
                            {
                                if (bLocked2) { System.Threading.Monitor.Exit(m_physicalToLogicalIdLocker); }
                            }
                        }
                    }

                    if (m_onLogicalDeviceDiscovered != null)
                    {
                        m_onLogicalDeviceDiscovered(this, new LogicalDeviceDiscoveryEventArgs(true, m_logicalDevicesById[logicalDeviceId]));
                    }
                }
                finally
                {
                    if (bLocked) { System.Threading.Monitor.Exit(m_logicalDevicesByIdLocker); }
                }
            }
        }
        #endregion

    }
}
