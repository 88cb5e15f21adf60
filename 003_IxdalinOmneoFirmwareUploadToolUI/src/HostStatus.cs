/*
 * Tracks one discovered logical device as a row in the collapsed list view. For each physical
 * device and firmware component it keeps a nested ComponentStatus, which in advanced mode adds its
 * own row to the complete list view. SetComponents must run first: it builds the host row and
 * progress bar that the Status, DeviceConnectionStatus and Progress setters write into, and later
 * calls refresh that row in place and add or update component entries. Upload progress then
 * arrives through SetComponentStatus and SetComponentProgress, which map between main application,
 * gateware and bitstream when the exact component is not stored. Support for each component drives
 * row colours through SetSupported, behind a flag that ChangeSupportedComponents raises and
 * Refresh consumes.
 */
namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    #region namespaces

    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Globalization;
    using System.Windows.Forms;

    using Oca.HostInterface.Interfaces;
    using Oca.Occ.DataTypes.Framework;

    using Ixdalin.Omneo.DataTypes;
    using Ixdalin.Omneo.FirmwareUploadTool.UI.Controls;
    using Ixdalin.Omneo.FirmwareUploadTool.Upload;
    using Properties;

    #endregion namespaces

    /// <summary>
    /// Owns the host progress bar and every ComponentStatus it creates, and Dispose releases them.
    /// The two list views passed to the constructor are only referenced and are never disposed
    /// here.
    /// </summary>
    public class HostStatus : Helpers.BaseClass
    {
        #region constants

        private const int LOCATION_LEADING_MODELID = 0;

        #endregion constants

        #region members

        /// <summary>
        /// The outer key is PhysicalDevice.PhysicalDeviceId and the inner key is the component cast
        /// from OcaVersion.Component. An inner dictionary is created on the first version seen for
        /// a device. No method here removes entries, so after RemoveAllComponents the statuses stay
        /// reachable by SetComponentStatus and SetComponentProgress.
        /// </summary>
        private readonly Dictionary<ulong, Dictionary<OmneoComponent, ComponentStatus>> m_components =
            new Dictionary<ulong, Dictionary<OmneoComponent, ComponentStatus>>();

        /// <summary>
        /// Receives the single host row built in SetComponents, together with its progress bar and
        /// control cell.
        /// </summary>
        private EXListView m_lvCollapsed;
        /// <summary>
        /// Receives one row per component, but only when ComponentStatus is built in advanced mode.
        /// </summary>
        private EXListView m_lvComplete;
        private ProgressBar m_progressBar;
        /// <summary>
        /// Stays null until SetComponents sees at least one physical device. Whether it is null
        /// decides if SetComponents creates the row or updates it in place.
        /// </summary>
        private ListViewItem m_hostListViewItem;
        private ReadOnlyCollection<OmneoComponent> m_supportedComponents;
        /// <summary>
        /// Overall upload state. UpdateStatus combines it with m_physicalDeviceStatus to pick the
        /// status cell text and colours.
        /// </summary>
        private FirmwareUploadStatus m_totalStatus;
        private FirmwareUploadConnectionStatus m_physicalDeviceStatus;
        /// <summary>
        /// Keeps the exact value last assigned, while the progress bar only holds the truncated
        /// integer.
        /// </summary>
        private double m_progress;
        /// <summary>
        /// Set by SetComponents and ChangeSupportedComponents and cleared at the end of every
        /// SetSupported call. It limits the recolouring of the host row to moments when supported
        /// flags may have changed.
        /// </summary>
        private bool m_supportedUpdateNeeded;
        /// <summary>
        /// Chooses the serial number format of the host row and whether each ComponentStatus builds
        /// its own row and progress bar.
        /// </summary>
        private bool m_useAdvancedMode;

        #endregion members

        #region properties

        public ReadOnlyCollection<OmneoComponent> SupportedComponents
        {
            get { return m_supportedComponents; }
        }

        /// <summary>
        /// An equal value returns early, so the row is not repainted. A new value calls
        /// UpdateStatus, which shows the connection state only while Status is Idle. For example,
        /// with Status Uploading a change to Lost leaves the cell at the active text until Status
        /// returns to Idle.
        /// </summary>
        public FirmwareUploadConnectionStatus DeviceConnectionStatus
        {
            get { return m_physicalDeviceStatus; }
            set
            {
                if (value == m_physicalDeviceStatus)
                {
                    return;
                }

                m_physicalDeviceStatus = value;
                UpdateStatus();
            }
        }

        /// <summary>
        /// A changed value is rendered at once through UpdateStatus. Like DeviceConnectionStatus,
        /// it expects SetComponents to have already built m_hostListViewItem and m_progressBar.
        /// </summary>
        public FirmwareUploadStatus Status
        {
            get { return m_totalStatus; }
            set
            {
                if (value == m_totalStatus)
                {
                    return;
                }

                m_totalStatus = value;
                UpdateStatus();
            }
        }

        /// <summary>
        /// The bar is written only when the new value leaves the band from its current Value up to
        /// Value + 1, which skips repaints for small steps. With Value 40: assigning 40.7 changes
        /// nothing; 41.5 sets 41; 39.9 sets 39. Values must stay within the 0 to 100 range set in
        /// SetComponents, because ProgressBar rejects a Value outside Minimum and Maximum.
        /// </summary>
        public double Progress
        {
            get { return m_progress; }
            set
            {
                m_progress = value;
                if (m_progress > m_progressBar.Value + 1 || m_progress < m_progressBar.Value)
                {
                    m_progressBar.Value = (int)m_progress;
                }
            }
        }

        /// <summary>
        /// Returns a copy of the current physical device ids. Devices added by a later
        /// SetComponents call do not appear in an earlier result.
        /// </summary>
        public ReadOnlyCollection<ulong> PhysicalDevices
        {
            get
            {
                var devices = new List<ulong>();
                foreach (ulong deviceId in m_components.Keys)
                {
                    devices.Add(deviceId);
                }

                return new ReadOnlyCollection<ulong>(devices);
            }
        }

        /// <summary>
        /// Null until SetComponents has created the host row.
        /// </summary>
        public ListViewItem ListItem { get { return m_hostListViewItem; } }

        #endregion properties

        #region constructor and destructor

        /// <summary>
        /// Releases the host progress bar and every ComponentStatus, which in turn release their
        /// own bars. The dictionary itself is left filled. base.Dispose runs in finally, so it
        /// still runs if a child Dispose throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    if (disposing)
                    {
                        if (m_progressBar != null)
                        {
                            m_progressBar.Dispose();
                            m_progressBar = null;
                        }

                        foreach (ulong deviceId in m_components.Keys)
                        {
                            foreach (var component in m_components[deviceId].Values)
                            {
                                component.Dispose();
                            }
                        }
                    }
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #endregion constructor and destructor

        /// <summary>
        /// Only stores its arguments. No row exists until SetComponents is called with a device
        /// that has at least one physical device.
        /// </summary>
        public HostStatus(EXListView lvCollapsed, EXListView lvComplete, ReadOnlyCollection<OmneoComponent> supportedComponents,
            bool useAdvancedMode)
        {
            m_lvCollapsed = lvCollapsed;
            m_lvComplete = lvComplete;
            m_supportedComponents = supportedComponents;
            m_useAdvancedMode = useAdvancedMode;
        }

        #region helper methods



        /// <summary>
        /// Builds the host row on the first call and refreshes it on later calls. It then adds or
        /// updates a ComponentStatus for every version of every physical device and recolours the
        /// row by support. A null argument is ignored. A discovery with no physical devices leaves
        /// leadingDevice null, so nothing is built or changed.
        /// </summary>
        public void SetComponents(LogicalDeviceDiscoveryEventArgs e)
        {
            if (null != e)
            {
                PhysicalDevice leadingDevice = null;
                PhysicalDevice discoveredDevice = null;
                // Starts from the logical device's own discovery state. The loop below can only
                // replace it with a failure state.
                FirmwareUploadConnectionStatus connectionStatus = e.DiscoveredDevice.IsPartiallyDiscovered
                    ? FirmwareUploadConnectionStatus.PartiallyDiscovered
                    : FirmwareUploadConnectionStatus.Discovered;

                // FailedToConnect always wins and FailedToRetrieveInformation never overwrites it,
                // so the result does not depend on enumeration order. For example, devices
                // reporting FailedToRetrieveInformation then FailedToConnect, or the reverse, both
                // end as FailedToConnect.
                foreach (PhysicalDevice device in e.DiscoveredDevice.PhysicalDevices.Values)
                {
                    discoveredDevice = device;
                    if (FirmwareUploadConnectionStatus.FailedToConnect == device.DeviceConnectionStatus)
                    {
                        // this has major priority
                        connectionStatus = FirmwareUploadConnectionStatus.FailedToConnect;
                    }
                    else if ((FirmwareUploadConnectionStatus.FailedToRetrieveInformation == device.DeviceConnectionStatus)
                             && (FirmwareUploadConnectionStatus.FailedToConnect != connectionStatus))
                    {
                        connectionStatus = FirmwareUploadConnectionStatus.FailedToRetrieveInformation;
                    }

                    // The host row shows the physical device whose ModelId equals LeadingModelId.
                    // If several match, the last one enumerated is kept.
                    if (device.ModelId == e.DiscoveredDevice.LeadingModelId)
                    {
                        leadingDevice = device;
                    }
                }

                // If no model matched, the last device enumerated stands in as the leading device.
                leadingDevice = leadingDevice != null ? leadingDevice : discoveredDevice;

                if (leadingDevice != null)
                {
                    // First call: the order of these SubItems.Add calls fixes the column
                    // positions. The update branch below relies on them when it writes by index,
                    // with literal indices 1 to 4 for domain, serial, inventory code and role, and
                    // Constants indices for the rest.
                    if (m_hostListViewItem == null)
                    {
                        m_hostListViewItem = new ListViewItem(leadingDevice.DeviceName);
                        // The row carries the logical device id, while each component row carries
                        // its physical device id.
                        m_hostListViewItem.Tag = e.DiscoveredDevice.LogicalDeviceId;
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(UploadHelpers.GetDomainFromHostName(leadingDevice.Hostname)));
                        // Advanced mode shows the additional serial with the original in brackets,
                        // as "{0} (original {1})". Otherwise only the additional serial is shown,
                        // and in both modes the plain serial is used when no additional serial
                        // exists.
                        if (m_useAdvancedMode)
                        {
                            if (!string.IsNullOrEmpty(leadingDevice.AdditionalSerialNumber))
                            {
                                m_hostListViewItem.SubItems.Add(new EXListViewSubItem(string.Format(CultureInfo.InvariantCulture,
                                    "{0} (original {1})",
                                    leadingDevice.AdditionalSerialNumber, leadingDevice.SerialNumber)));
                            }
                            else
                            {
                                m_hostListViewItem.SubItems.Add(new EXListViewSubItem(leadingDevice.SerialNumber));
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(leadingDevice.AdditionalSerialNumber))
                            {
                                m_hostListViewItem.SubItems.Add(new EXListViewSubItem(leadingDevice.AdditionalSerialNumber));
                            }
                            else
                            {
                                m_hostListViewItem.SubItems.Add(new EXListViewSubItem(leadingDevice.SerialNumber));
                            }
                        }

                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(leadingDevice.UserInventoryCode));
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(leadingDevice.Role));
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(leadingDevice.IPAddress));
                        // The port is formatted with the invariant culture, so the text does not
                        // depend on the machine's regional settings.
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem((string.Format(CultureInfo.InvariantCulture,
                            "{0}",
                            leadingDevice.Port))));
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(UploadHelpers.MACAddressUInt64ToString(leadingDevice.MACaddress)));
                        // The component column stays empty on the host row; only component rows
                        // name a component.
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(string.Empty));

                        // Uses DeviceRevisionId unless it is empty, or it starts with "OMNEO" and
                        // contains " P". Otherwise it takes the first MainApplication or Gateware
                        // version, then the first BootLoader version, then the first version of
                        // any kind. Unknown remains when Versions is null or empty.
                        string deviceRevision = Resources.Unknown;
                        if (!string.IsNullOrEmpty(leadingDevice.DeviceRevisionId)
                            && !(leadingDevice.DeviceRevisionId.StartsWith("OMNEO", StringComparison.Ordinal) && leadingDevice.DeviceRevisionId.Contains(" P")))
                        {
                            deviceRevision = leadingDevice.DeviceRevisionId;
                        }
                        else
                        {
                            bool found = false;
                            if (leadingDevice.Versions != null)
                            {
                                // The first pass stops at the earliest main application or
                                // gateware entry, so list order decides between the two.
                                foreach (OcaVersion version in leadingDevice.Versions)
                                {
                                    if (Oca.Occ.DataTypes.Management.OcaComponent.MainApplication == version.Component ||
                                        Oca.Occ.DataTypes.Management.OcaComponent.Gateware == version.Component)
                                    {
                                        deviceRevision = CreateVersionString(version);
                                        found = true;
                                        break;
                                    }
                                }

                                // The boot loader is tried only when no main application or
                                // gateware version exists.
                                if (!found)
                                {
                                    foreach (OcaVersion version in leadingDevice.Versions)
                                    {
                                        if (Oca.Occ.DataTypes.Management.OcaComponent.BootLoader == version.Component)
                                        {
                                            deviceRevision = CreateVersionString(version);
                                            found = true;
                                            break;
                                        }
                                    }

                                    // The last resort is the first entry, whatever component it
                                    // describes.
                                    if (!found && leadingDevice.Versions.Count > 0)
                                    {
                                        deviceRevision = CreateVersionString(leadingDevice.Versions[0]);
                                    }
                                }
                            }
                        }

                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(deviceRevision));
                        // connectionStatus here can only be Discovered, PartiallyDiscovered,
                        // FailedToConnect or FailedToRetrieveInformation. With an empty current
                        // text, CreateDeviceStatusString therefore yields the idle, partially
                        // discovered, failed-to-connect or failed-to-retrieve text.
                        m_hostListViewItem.SubItems.Add(new EXListViewSubItem(CreateDeviceStatusString(string.Empty,
                            FirmwareUploadStatus.Idle, connectionStatus)));

                        // The last cell hosts the progress bar. The bar's Tag points back to the
                        // row, and it runs from 0 to 100, the range the Progress setter must stay
                        // within.
                        var controlSubItem = new EXControlListViewSubItem();
                        m_hostListViewItem.SubItems.Add(controlSubItem);
                        m_progressBar = new ProgressBar();
                        m_progressBar.Tag = m_hostListViewItem;
                        m_progressBar.Minimum = 0;
                        m_progressBar.Maximum = 100;
                        m_progressBar.Step = 1;

                        // BeginUpdate and EndUpdate wrap the insertion so the list view repaints
                        // once after the row and its control are added.
                        m_lvCollapsed.BeginUpdate();
                        m_lvCollapsed.AddItem(m_hostListViewItem, m_progressBar, controlSubItem);
                        m_lvCollapsed.EndUpdate();
                    }
                    else
                    {
                        // Later discoveries may carry partial data, so name, domain and serial are
                        // overwritten only when the new value is non-empty. This keeps information
                        // learned earlier.
                        if (!string.IsNullOrEmpty(leadingDevice.DeviceName))
                        {
                            m_hostListViewItem.SubItems[Constants.LVNameIndex].Text = leadingDevice.DeviceName;
                        }

                        string domain = UploadHelpers.GetDomainFromHostName(leadingDevice.Hostname);
                        if (!string.IsNullOrEmpty(domain))
                        {
                            m_hostListViewItem.SubItems[1].Text = domain;
                        }

                        if (m_useAdvancedMode)
                        {
                            if (!string.IsNullOrEmpty(leadingDevice.AdditionalSerialNumber))
                            {
                                m_hostListViewItem.SubItems[2].Text = string.Format(CultureInfo.InvariantCulture,
                                    "{0} (original {1})",
                                    leadingDevice.AdditionalSerialNumber, leadingDevice.SerialNumber);
                            }
                            else if (!string.IsNullOrEmpty(leadingDevice.SerialNumber))
                            {
                                m_hostListViewItem.SubItems[2].Text = leadingDevice.SerialNumber;
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(leadingDevice.AdditionalSerialNumber))
                            {
                                m_hostListViewItem.SubItems[2].Text = leadingDevice.AdditionalSerialNumber;
                            }
                            else if (!string.IsNullOrEmpty(leadingDevice.SerialNumber))
                            {
                                m_hostListViewItem.SubItems[2].Text = leadingDevice.SerialNumber;
                            }
                        }

                        // Inventory code and role are written unconditionally, so an empty value
                        // from this discovery clears them.
                        m_hostListViewItem.SubItems[3].Text = leadingDevice.UserInventoryCode;
                        m_hostListViewItem.SubItems[4].Text = leadingDevice.Role;
                        if (!string.IsNullOrEmpty(leadingDevice.IPAddress))
                        {
                            m_hostListViewItem.SubItems[Constants.LVIPAddressIndex].Text = leadingDevice.IPAddress;
                        }

                        // A port of 0 or a MAC of 0 is treated as not reported and keeps the shown
                        // value.
                        if (leadingDevice.Port != 0)
                        {
                            m_hostListViewItem.SubItems[Constants.LVPortIndex].Text = string.Format(CultureInfo.InvariantCulture, "{0}",leadingDevice.Port);
                        }

                        if (0 != leadingDevice.MACaddress)
                        {
                            m_hostListViewItem.SubItems[Constants.LVMACAddressIndex].Text = UploadHelpers.MACAddressUInt64ToString(leadingDevice.MACaddress);
                        }

                        // Clears the component column in case the row was reused.
                        m_hostListViewItem.SubItems[Constants.LVComponentIndex].Text = string.Empty;

                        // Same revision rule as when the row was created.
                        string deviceRevision = Resources.Unknown;
                        if (!string.IsNullOrEmpty(leadingDevice.DeviceRevisionId)
                            && !(leadingDevice.DeviceRevisionId.StartsWith("OMNEO", StringComparison.Ordinal) && leadingDevice.DeviceRevisionId.Contains(" P")))
                        {
                            deviceRevision = leadingDevice.DeviceRevisionId;
                        }
                        else
                        {
                            bool found = false;
                            if (leadingDevice.Versions != null)
                            {
                                foreach (OcaVersion version in leadingDevice.Versions)
                                {
                                    if (Oca.Occ.DataTypes.Management.OcaComponent.MainApplication == version.Component ||
                                        Oca.Occ.DataTypes.Management.OcaComponent.Gateware == version.Component)
                                    {
                                        deviceRevision = CreateVersionString(version);
                                        found = true;
                                        break;
                                    }
                                }

                                if (!found)
                                {
                                    foreach (OcaVersion version in leadingDevice.Versions)
                                    {
                                        if (Oca.Occ.DataTypes.Management.OcaComponent.BootLoader == version.Component)
                                        {
                                            deviceRevision = CreateVersionString(version);
                                            found = true;
                                            break;
                                        }
                                    }

                                    if (!found && leadingDevice.Versions.Count > 0)
                                    {
                                        deviceRevision = CreateVersionString(leadingDevice.Versions[0]);
                                    }
                                }
                            }
                        }

                        m_hostListViewItem.SubItems[Constants.LVVersionIndex].Text = deviceRevision;
                        // Passing the current cell text lets CreateDeviceStatusString move from a
                        // failure or partial text to idle when the device is now fully discovered.
                        // Any other text, such as an upload state, is kept when the discovery is
                        // plain Discovered.
                        m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = CreateDeviceStatusString(m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text,
                            FirmwareUploadStatus.Idle, connectionStatus);
                    }

                    // update device specific components
                    foreach (PhysicalDevice device in e.DiscoveredDevice.PhysicalDevices.Values)
                    {
                        var subDeviceComponents = new List<OmneoComponent>();

                        // A device whose Versions is null gets no inner dictionary and no
                        // component entries.
                        if (device.Versions != null)
                        {
                            foreach (OcaVersion version in device.Versions)
                            {
                                // The component kind becomes the inner key. A component listed
                                // twice for the same device updates the existing entry instead of
                                // adding a second row.
                                OmneoComponent componentId = (OmneoComponent)version.Component;
                                if (!subDeviceComponents.Contains(componentId))
                                {
                                    subDeviceComponents.Add(componentId);
                                }

                                // The inner dictionary is created on the first version of each
                                // physical device.
                                if (!m_components.ContainsKey(device.PhysicalDeviceId))
                                {
                                    m_components.Add(device.PhysicalDeviceId,
                                        new Dictionary<OmneoComponent, ComponentStatus>());
                                }

                                // For an existing component only the version and port cells are
                                // refreshed. Both setters change nothing outside advanced mode.
                                if (m_components[device.PhysicalDeviceId].ContainsKey(componentId))
                                {
                                    // version should be updated but physical device info remains unchanged
                                    m_components[device.PhysicalDeviceId][componentId].Version =
                                        CreateVersionString(version);
                                    // alpha revisions did not get the correct port, so try again if "from hardware" information is provided
                                    m_components[device.PhysicalDeviceId][componentId].Port =
                                        string.Format(CultureInfo.InvariantCulture, "{0}", leadingDevice.Port);
                                }
                                else
                                {
                                    // Main application and gateware or bitstream count as one
                                    // upload target. With supported = {Gateware}, MainApplication
                                    // is supported; with supported = {MainApplication}, Bitstream
                                    // is supported. Any other component, such as BootLoader, is
                                    // supported only when it is in the list.
                                    bool supported;
                                    if (componentId == OmneoComponent.MainApplication
                                        && (m_supportedComponents.Contains(OmneoComponent.Gateware)
                                            || m_supportedComponents.Contains(OmneoComponent.Bitstream)))
                                    {
                                        supported = true;
                                    }
                                    else if (m_supportedComponents.Contains(OmneoComponent.MainApplication)
                                             && (componentId == OmneoComponent.Gateware || componentId == OmneoComponent.Bitstream))
                                    {
                                        supported = true;
                                    }
                                    else
                                    {
                                        supported = m_supportedComponents.Contains(componentId);
                                    }

                                    // In advanced mode the constructor also adds a row to
                                    // m_lvComplete with its own hidden progress bar.
                                    m_components[device.PhysicalDeviceId].Add(componentId,
                                        new ComponentStatus(device, version, m_lvComplete, supported, m_useAdvancedMode));
                                }
                            }
                        }

                        // For the leading device, when DeviceRevisionId is not usable, the version
                        // cell is rewritten from this device's version list using the same
                        // priority as above. This happens in the branch where no main application
                        // or gateware entry was found.
                        if (m_hostListViewItem != null)
                        {
                            string deviceRevision = Resources.Unknown;
                            if (leadingDevice == device
                                && (string.IsNullOrEmpty(leadingDevice.DeviceRevisionId)
                                    || (leadingDevice.DeviceRevisionId.StartsWith("OMNEO", StringComparison.Ordinal) && leadingDevice.DeviceRevisionId.Contains(" P"))))
                            {
                                bool found = false;
                                if (device.Versions != null)
                                {
                                    foreach (OcaVersion version in device.Versions)
                                    {
                                        if (Oca.Occ.DataTypes.Management.OcaComponent.MainApplication == version.Component ||
                                            Oca.Occ.DataTypes.Management.OcaComponent.Gateware == version.Component)
                                        {
                                            deviceRevision = CreateVersionString(version);
                                            found = true;
                                            break;
                                        }
                                    }

                                    if (!found)
                                    {
                                        if (device.Versions != null)
                                        {
                                            foreach (OcaVersion version in device.Versions)
                                            {
                                                if (Oca.Occ.DataTypes.Management.OcaComponent.BootLoader == version.Component)
                                                {
                                                    deviceRevision = CreateVersionString(version);
                                                    found = true;
                                                    break;
                                                }
                                            }

                                            if (!found && device.Versions.Count > 0)
                                            {
                                                deviceRevision = CreateVersionString(device.Versions[0]);
                                            }
                                        }

                                        m_hostListViewItem.SubItems[Constants.LVVersionIndex].Text = deviceRevision;
                                    }
                                }
                            }
                        }
                    }

                    // Components may have been added, so the flag is raised and SetSupported
                    // recolours the host row immediately.
                    m_supportedUpdateNeeded = true;
                    SetSupported();
                }
            }
        }

        /// <summary>
        /// Takes every component row out of m_lvComplete through ComponentStatus.Remove. The
        /// dictionary keeps its entries and the host row is left in place.
        /// </summary>
        public void RemoveAllComponents()
        {
            if (m_components != null)
            {
                foreach (var dict in m_components.Values)
                {
                    foreach (var component in dict.Values)
                    {
                        component.Remove();
                    }
                }
            }
        }

        /// <summary>
        /// Routes an upload status to a stored component. It first tries an exact match, then a
        /// stored MainApplication for a Gateware or Bitstream request, then for a MainApplication
        /// request a stored Gateware followed by Bitstream. Unmatched ids or components are logged
        /// as warnings.
        /// </summary>
        public bool SetComponentStatus(ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status)
        {
            bool statusChanged = false;
            if (m_components.ContainsKey(physicalDeviceId))
            {
                if (m_components[physicalDeviceId].ContainsKey(component))
                {
                    m_components[physicalDeviceId][component].Status = status;
                    statusChanged = true;
                }
                else
                {
                    // Example: a device stored with MainApplication that receives a Gateware
                    // status shows it on the main application entry.
                    if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.MainApplication)
                         && (component == OmneoComponent.Gateware || component == OmneoComponent.Bitstream))
                    {
                        // in older revisions main application was shown but gateware was saved as a progress of main application
                        m_components[physicalDeviceId][OmneoComponent.MainApplication].Status = status;
                        statusChanged = true;
                    }
                    else if (component == OmneoComponent.MainApplication)
                    {
                        // in newer revisions gateware is listed separately but main application status should be applied
                        if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Gateware))
                        {
                            m_components[physicalDeviceId][OmneoComponent.Gateware].Status = status;
                            statusChanged = true;
                        }
                        else if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Bitstream))
                        {
                            m_components[physicalDeviceId][OmneoComponent.Bitstream].Status = status;
                            statusChanged = true;
                        }
                        else
                        {
                            // This warning covers a MainApplication request for a device with
                            // neither Gateware nor Bitstream stored.
                            OcfHostInterface.LogWarning(
                                "SetComponentStatus m_components with physId {0} component {1} not found {2}",
                                physicalDeviceId, component, status);
                        }
                    }
                    else
                    {
                        OcfHostInterface.LogWarning(
                            "SetComponentStatus m_components with physId {0} component {1} not found {2}", physicalDeviceId,
                            component, status);
                    }
                }
            }
            else
            {
                // The physical device was never seen by SetComponents, or none of its versions
                // were listed.
                OcfHostInterface.LogWarning("SetComponentStatus m_components physId not found {0} {1} {2}", physicalDeviceId,
                    component, status);
            }

            // True means an entry was found and assigned, not that its status differed.
            // ComponentStatus ignores an equal value, but this still returns true.
            return statusChanged;
        }

        /// <summary>
        /// Uses the same component mapping as SetComponentStatus but returns silently when nothing
        /// matches. Progress lands only on a component entry; the host bar is driven separately
        /// through Progress.
        /// </summary>
        public void SetComponentProgress(ulong physicalDeviceId, OmneoComponent component, double progress)
        {
            if (m_components.ContainsKey(physicalDeviceId))
            {
                if (m_components[physicalDeviceId].ContainsKey(component))
                {
                    m_components[physicalDeviceId][component].Progress = progress;
                    return;
                }
                if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.MainApplication)
                    && (component == OmneoComponent.Gateware || component == OmneoComponent.Bitstream))
                {
                    // in older revisions main application was shown but gateware was saved as a progress of main application
                    m_components[physicalDeviceId][OmneoComponent.MainApplication].Progress = progress;
                    return;
                }
                if (component == OmneoComponent.MainApplication)
                {
                    // in newer revisions gateware is listed separately but main application status should be applied
                    if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Gateware))
                    {
                        m_components[physicalDeviceId][OmneoComponent.Gateware].Progress = progress;
                        return;
                    }
                    // Bitstream is tried only after Gateware, matching the order in
                    // SetComponentStatus.
                    if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Bitstream))
                    {
                        m_components[physicalDeviceId][OmneoComponent.Bitstream].Progress = progress;
                    }
                }
            }
        }

        /// <summary>
        /// Recolours the host row only when the flag is raised. Calling it after
        /// ChangeSupportedComponents applies the new support state to the host row; a second call
        /// does nothing.
        /// </summary>
        public void Refresh()
        {
            SetSupported();
        }

        /// <summary>
        /// Replaces the supported list and recomputes Supported for every stored component with the
        /// same pairing rule as SetComponents. Component rows are recoloured at once, but the host
        /// row waits for Refresh or the next SetComponents.
        /// </summary>
        public void ChangeSupportedComponents(ReadOnlyCollection<OmneoComponent> supportedComponents)
        {
            m_supportedComponents = supportedComponents;

            foreach (ulong deviceId in m_components.Keys)
            {
                foreach (var component in m_components[deviceId])
                {
                    if ((m_supportedComponents.Contains(OmneoComponent.Gateware) ||
                         m_supportedComponents.Contains(OmneoComponent.Bitstream))
                        && component.Key == OmneoComponent.MainApplication)
                    {
                        component.Value.Supported = true;
                    }
                    else if ((m_supportedComponents.Contains(OmneoComponent.MainApplication))
                             && (component.Key == OmneoComponent.Gateware || component.Key == OmneoComponent.Bitstream))
                    {
                        component.Value.Supported = true;
                    }
                    else
                    {
                        component.Value.Supported = m_supportedComponents.Contains(component.Key);
                    }
                }
            }

            // Raises the flag only, so SetSupported still has to run to recolour the host row.
            m_supportedUpdateNeeded = true;
        }

        #endregion helper methods

        #region private methods

        /// <summary>
        /// Renders m_totalStatus into the host status cell and progress bar; for Idle,
        /// m_physicalDeviceStatus picks the text instead. Both m_hostListViewItem and m_progressBar
        /// must already exist.
        /// </summary>
        private void UpdateStatus()
        {
            switch (m_totalStatus)
            {
                // Waiting resets both the bar and m_progress. The next Progress value is then
                // compared against 0, so the first update of a new upload is drawn.
                case FirmwareUploadStatus.Waiting:
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusWaiting;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                    m_progressBar.Visible = false;
                    m_progressBar.Value = 0;
                    m_progress = 0;
                    break;

                // Only Uploading shows the bar. Its value is left untouched, so progress already
                // drawn stays visible.
                case FirmwareUploadStatus.Uploading:
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusActive;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                    m_progressBar.Visible = true;
                    break;

                // Failed and Finished hide the bar without clearing its value. Any later Idle or
                // Waiting state sets it back to 0.
                case FirmwareUploadStatus.Failed:
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusFailed;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusFailedBackColor;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.StatusFailedForeColor;
                    m_progressBar.Visible = false;
                    break;

                case FirmwareUploadStatus.Finished:
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusFinished;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                    m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                    m_progressBar.Visible = false;
                    break;

                // While idle the connection state decides the text. Lost and PartiallyDiscovered
                // use the OK colours, while the two failure states use the failed colours.
                case FirmwareUploadStatus.Idle:
                    switch (m_physicalDeviceStatus)
                    {
                        case FirmwareUploadConnectionStatus.Lost:
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusLost;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;

                        case FirmwareUploadConnectionStatus.FailedToConnect:
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusFailedToConnect;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusFailedBackColor;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.StatusFailedForeColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;

                        case FirmwareUploadConnectionStatus.FailedToRetrieveInformation:
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusFailedToRetrieveInformation;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusFailedBackColor;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.StatusFailedForeColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;

                        case FirmwareUploadConnectionStatus.PartiallyDiscovered:
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusPartiallyDiscovered;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;

                        // Discovered and any other connection state fall back to the idle text.
                        default:
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusIdle;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                            m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;
                    }

                    break;

                // Values other than the five handled leave the row unchanged.
                default:
                    break;
            }
        }

        /// <summary>
        /// When the flag is raised, paints every host row cell in the supported colour if any
        /// component on any physical device is supported, and in the unsupported colour otherwise.
        /// With no components at all the row is unsupported.
        /// </summary>
        private void SetSupported()
        {
            if (m_supportedUpdateNeeded)
            {
                // check for supported
                bool supported = false;
                foreach (ulong deviceId in m_components.Keys)
                {
                    foreach (var component in m_components[deviceId].Values)
                    {
                        // The break leaves only the inner loop. The outer loop keeps scanning,
                        // which does not change a result that is already true.
                        if (component.Supported)
                        {
                            supported = true;
                            break;
                        }
                    }
                }

                if (m_hostListViewItem != null)
                {
                    foreach (var subItem in m_hostListViewItem.SubItems)
                    {
                        ((ListViewItem.ListViewSubItem)subItem).ForeColor = supported ? Constants.SupportedColor :
                            Constants.UnsupportedColor;
                    }
                    // Keeps the failure colour on the status cell, which the loop above overwrote.
                    if (m_totalStatus == FirmwareUploadStatus.Failed)
                    {
                        m_hostListViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.StatusFailedForeColor;
                    }
                }
            }

            // Cleared even when nothing was done, so a repeated Refresh does no work until the
            // flag is raised again.
            m_supportedUpdateNeeded = false;
        }

        /// <summary>
        /// Pads minor to two digits and build to four. For example, Major 2, Minor 5, Build 37
        /// gives "2.05.0037".
        /// </summary>
        private static string CreateVersionString(OcaVersion version)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}.{1:D2}.{2:D4}", version.Major, version.Minor, version.Build);
        }

        /// <summary>
        /// Returns the status text for a row while idle, and an empty string for any other status.
        /// Empty or failure/partial current text with Discovered gives the idle text. Otherwise the
        /// three failure/partial connection states give their own text and anything else returns
        /// current unchanged. For example, current = failed-to-connect text with
        /// PartiallyDiscovered gives the partially discovered text; current = idle text with
        /// Discovered stays the idle text.
        /// </summary>
        private static string CreateDeviceStatusString(string current, FirmwareUploadStatus status, FirmwareUploadConnectionStatus connectionStatus)
        {
            var result = string.Empty;
            if (FirmwareUploadStatus.Idle == status)
            {
                // Texts are compared with OrdinalIgnoreCase against the resource strings, so the
                // cell must hold exactly one of those texts for the switch to idle to happen.
                if (string.IsNullOrEmpty(current)
                    || string.Compare(current, Resources.StatusFailedToConnect, StringComparison.OrdinalIgnoreCase) == 0
                    || string.Compare(current, Resources.StatusFailedToRetrieveInformation, StringComparison.OrdinalIgnoreCase) == 0
                    || string.Compare(current, Resources.StatusPartiallyDiscovered, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    // if we have lost the connection and connection status is discovered we should update the status
                    if (FirmwareUploadConnectionStatus.Discovered == connectionStatus)
                    {
                        result = Resources.StatusIdle;
                        return result;
                    }
                }

                switch (connectionStatus)
                {
                    case FirmwareUploadConnectionStatus.FailedToConnect:
                        result = Resources.StatusFailedToConnect;
                        break;

                    case FirmwareUploadConnectionStatus.FailedToRetrieveInformation:
                        result = Resources.StatusFailedToRetrieveInformation;
                        break;

                    case FirmwareUploadConnectionStatus.PartiallyDiscovered:
                        result = Resources.StatusPartiallyDiscovered;
                        break;

                    default:
                        result = current;
                        break;
                }
            }

            return result;
        }

        #endregion private methods

        #region private class

        /// <summary>
        /// Per-component state for one physical device. In advanced mode it owns a row in the
        /// complete list view plus a progress bar. Otherwise it holds only the supported flag,
        /// status and progress, and every UI write is skipped.
        /// </summary>
        private class ComponentStatus : Helpers.BaseClass
        {
            #region members

            /// <summary>
            /// Exact last progress value. The progress bar holds its truncated integer form.
            /// </summary>
            private double m_progress;
            /// <summary>
            /// Created only in advanced mode. It stays null otherwise, and so does m_listViewItem.
            /// </summary>
            private ProgressBar m_progressBar;
            private EXListView m_componentListView;
            private ListViewItem m_listViewItem;
            /// <summary>
            /// Read by the host's SetSupported to decide the host row colour.
            /// </summary>
            private bool m_bSupported;
            private FirmwareUploadStatus m_uploadStatus;
            private bool m_bAdvancedMode;

            #endregion members

            #region properties

            /// <summary>
            /// The setter recolours the row only when the row exists, which is in advanced mode.
            /// </summary>
            internal bool Supported
            {
                get { return m_bSupported; }
                set
                {
                    {
                        m_bSupported = value;
                        if (m_listViewItem == null)
                        {
                            return;
                        }

                        foreach (var subitem in m_listViewItem.SubItems)
                        {
                            ((ListViewItem.ListViewSubItem)subitem).ForeColor = value ? Constants.SupportedColor :
                                Constants.UnsupportedColor;
                        }
                    }
                }
            }

            /// <summary>
            /// Write-only. Outside advanced mode the value is dropped, because no row exists.
            /// </summary>
            internal string Version 
            { 
                set 
                { 
                    if (m_bAdvancedMode)
                    {
                        m_listViewItem.SubItems[Constants.LVVersionIndex].Text = value;
                    }
                } 
            }

            /// <summary>
            /// Write-only, and dropped outside advanced mode like Version.
            /// </summary>
            internal string Port 
            { 
                set 
                { 
                    if (m_bAdvancedMode)
                    {
                        m_listViewItem.SubItems[Constants.LVPortIndex].Text = value;
                    }
                } 
            }
            /// <summary>
            /// Status only writes the row and bar in advanced mode, where they exist.
            /// </summary>
            internal FirmwareUploadStatus Status
            {
                set
                {
                    // An equal value does nothing, so repeated status reports do not repaint the
                    // row.
                    if (value != m_uploadStatus)
                    {
                        m_uploadStatus = value;
                        // The new status is still stored outside advanced mode, so the equality
                        // check above stays correct if the same value arrives again.
                        if (!m_bAdvancedMode)
                        {
                            return;
                        }

                        switch (m_uploadStatus)
                        {
                            // Mirrors the host's UpdateStatus: Waiting resets the bar and
                            // m_progress, Uploading shows the bar, and Failed and Finished hide it
                            // while keeping its value.
                            case FirmwareUploadStatus.Waiting:
                                m_listViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusWaiting;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = false;
                                m_progressBar.Value = 0;
                                m_progress = 0;
                                break;

                            case FirmwareUploadStatus.Uploading:
                                m_listViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusActive;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = true;
                                break;

                            case FirmwareUploadStatus.Failed:
                                m_listViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusFailed;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusFailedBackColor;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.StatusFailedForeColor;
                                m_progressBar.Visible = false;
                                break;

                            case FirmwareUploadStatus.Finished:
                                m_listViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusFinished;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = false;
                                break;

                            // Unlike the host row, Idle here always shows the idle text, since a
                            // component has no connection state.
                            case FirmwareUploadStatus.Idle:
                                m_listViewItem.SubItems[Constants.LVStatusIndex].Text = Resources.StatusIdle;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[Constants.LVStatusIndex].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = false;
                                m_progressBar.Value = 0;
                                break;
                        }
                    }
                }
            }

            /// <summary>
            /// Stores the value in every mode, but draws only in advanced mode. It uses the same
            /// band as the host Progress setter: with Value 40, 40.7 is skipped and 41.5 sets 41.
            /// Values must stay within 0 to 100.
            /// </summary>
            internal double Progress
            {
                set
                {
                    m_progress = value;
                    if (m_bAdvancedMode)
                    {
                        if (m_progress > m_progressBar.Value + 1 || m_progress < m_progressBar.Value)
                        {
                            m_progressBar.Value = (int)m_progress;
                        }
                    }
                }
            }

            #endregion properties

            /// <summary>
            /// Releases only the progress bar. The row stays in m_lvComplete until Remove is
            /// called.
            /// </summary>
            protected override void Dispose(bool disposing)
            {
                try
                {
                    if (!Disposed)
                    {
                        if (disposing && m_progressBar != null)
                        {
                            m_progressBar.Dispose();
                            m_progressBar = null;
                        }
                    }
                }
                finally
                {
                    base.Dispose(disposing);
                }
            }

            #region constructor

            /// <summary>
            /// Outside advanced mode only the list view reference and flags are stored. In advanced
            /// mode a row is built whose columns match the host row layout, with the component name
            /// and version filled in. The row is then added to the list view together with a hidden
            /// progress bar.
            /// </summary>
            internal ComponentStatus(PhysicalDevice device, OcaVersion version, EXListView lvi, bool bSupported, bool bAdvancedMode)
            {
                m_componentListView = lvi;
                m_bSupported = bSupported;
                m_bAdvancedMode = bAdvancedMode;

                if (bAdvancedMode)
                {
                    m_progressBar = new ProgressBar();
                    m_progressBar.Visible = false;

                    m_listViewItem = new ListViewItem(device.DeviceName);
                    // The component row carries the physical device id, while the host row carries
                    // the logical device id.
                    m_listViewItem.Tag = device.PhysicalDeviceId;
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(UploadHelpers.GetDomainFromHostName(device.Hostname)));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(device.SerialNumber));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(device.UserInventoryCode));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(device.Role));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(device.IPAddress));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem((device.Port.ToString(CultureInfo.InvariantCulture))));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(UploadHelpers.MACAddressUInt64ToString(device.MACaddress)));

                    OmneoComponent component = (OmneoComponent)version.Component;

                    m_listViewItem.SubItems.Add(new EXListViewSubItem(component.ToString()));
                    m_listViewItem.SubItems.Add(new EXListViewSubItem(CreateVersionString(version)));
                    // The status cell starts as idle text, while m_uploadStatus keeps its default
                    // until the Status setter is first given a different value.
                    m_listViewItem.SubItems.Add(Resources.StatusIdle);
                    // Runs after the status cell is added and before the control cell, so every
                    // text column, status included, is coloured by support.
                    Supported = m_bSupported;

                    var subitemAction = new EXControlListViewSubItem();
                    m_listViewItem.SubItems.Add(subitemAction);
                    m_progressBar.Tag = m_listViewItem;
                    m_progressBar.Minimum = 0;
                    m_progressBar.Maximum = 100;
                    m_progressBar.Step = 1;

                    // Begin and EndUpdate around AddItem give a single repaint for the new row and
                    // its embedded progress bar.
                    m_componentListView.BeginUpdate();
                    m_componentListView.AddItem(m_listViewItem, m_progressBar, subitemAction);
                    m_componentListView.EndUpdate();
                }
            }

            #endregion constructor

            #region helper methods

            /// <summary>
            /// Takes this component's row out of m_lvComplete. The progress bar is released only by
            /// Dispose.
            /// </summary>
            internal void Remove()
            {
                m_componentListView.RemoveItem(m_listViewItem);
            }

            #endregion helper methods
        }

        #endregion private class
    }
}
