/*
 * Tracks one discovered logical device in a firmware upload UI: a single host row with an embedded
 * progress bar in the collapsed list view, plus a map from physical device id to component to
 * per-component status rows kept for the complete list view. SetComponents builds or refreshes the
 * host row from a discovery event and creates or updates a ComponentStatus entry for each reported
 * version. Status and progress calls are routed to those entries, with NatBoot standing in for Tft
 * or Dsp and the other way round. Supported flags set row foreground colours, and the Status and
 * DeviceConnectionStatus setters rewrite the status column. Those setters, and Progress, need the
 * host row and bar that only exist once SetComponents has found a main physical device.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows.Forms;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.UI.Controls;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Helpers;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    public partial class HostStatus : BaseClass
    {
        #region Constants

        /// <summary>
        /// Sub-item index of the device name column; in a WinForms ListViewItem index 0 is the
        /// item's own text, so writing it renames the row.
        /// </summary>
        private const int LOCATION_LEADING_MODELID = 0;
        #endregion

        #region Member Valiables

        /// <summary>
        /// Keyed first by physical device id, then by component; the ContainsKey guards in
        /// SetComponents keep at most one ComponentStatus per component per physical device.
        /// </summary>
        private Dictionary<ulong, Dictionary<OmneoComponent, ComponentStatus>> m_components
            = new Dictionary<ulong, Dictionary<OmneoComponent, ComponentStatus>>();

        /// <summary>
        /// Receives the host row together with its progress bar.
        /// </summary>
        private EXListView m_lvCollapsed = null;
        /// <summary>
        /// Passed to every ComponentStatus created in SetComponents; ComponentStatus.Remove takes
        /// its row back out of this list.
        /// </summary>
        private EXListView m_lvComplete = null;

        // Collapsed
        private ProgressBar m_progressBar = null;
        /// <summary>
        /// Null until SetComponents finds a main physical device. Tag holds the logical device id.
        /// Sub-items are addressed by index: 1 domain, 2 serial, 3 inventory code, 4 role, 5 IP, 6
        /// port, 7 MAC, 8 blank, 9 version, 10 status, 11 progress bar.
        /// </summary>
        private ListViewItem m_hostListViewItem = null;
        private ReadOnlyCollection<OmneoComponent> m_supportedComponents = null;
        /// <summary>
        /// When this is Idle, UpdateStatus shows the connection status instead of an upload status.
        /// </summary>
        private FirmwareUploadStatus m_totalStatus = FirmwareUploadStatus.Idle;
        private FirmwareUploadConnectionStatus m_physicalDeviceStatus = FirmwareUploadConnectionStatus.Idle;
        private double m_progress = 0.0;
        /// <summary>
        /// Set by SetComponents and ChangeSupportedComponents and cleared by SetSupported, so the
        /// host row is recoloured only when one of those has run since the last recolour.
        /// </summary>
        private bool m_bSupportedUpdateNeeded = false;
        /// <summary>
        /// Handed unchanged to each ComponentStatus, where it decides whether version, port and
        /// progress are written to the component row.
        /// </summary>
        private bool m_bAdvancedMode = false;
        #endregion

        #region Properties
        /// <summary>
        /// Returns whichever collection was passed last, to the constructor or to
        /// ChangeSupportedComponents.
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> SupportedComponents
        {
            get
            {
                return m_supportedComponents;
            }
        }

        /// <summary>
        /// The row is redrawn only when the value actually changes; assigning the same value does
        /// nothing.
        /// </summary>
        public FirmwareUploadConnectionStatus DeviceConnectionStatus
        {
            get
            {
                return m_physicalDeviceStatus;
            }

            set
            {
                if (value != m_physicalDeviceStatus)
                {
                    m_physicalDeviceStatus = value;
                    UpdateStatus();
                }
            }
        }

        /// <summary>
        /// Same change-only rule as DeviceConnectionStatus; both setters funnel into UpdateStatus.
        /// </summary>
        public FirmwareUploadStatus Status
        {
            get
            {
                return m_totalStatus;
            }

            set
            {
                if (value != m_totalStatus)
                {
                    m_totalStatus = value;
                    UpdateStatus();
                }
            }
        }

        /// <summary>
        /// The full value is always stored, but the bar is written only when the value rises more
        /// than one above it or falls below it, and then truncated. With the bar at 40, 41.0 leaves
        /// it, 41.5 sets it to 41. Values must stay in the 0 to 100 range set in SetComponents,
        /// since ProgressBar.Value throws outside Minimum..Maximum.
        /// </summary>
        public double Progress
        {
            get
            {
                return m_progress;
            }

            set
            {
                m_progress = value;

                // reducing to a min of 1 redraw a percent easing the load on the GPU
                if ((m_progress > m_progressBar.Value + 1) || (m_progress < m_progressBar.Value))
                {
                    m_progressBar.Value = (int)m_progress;
                }
            }
        }

        /// <summary>
        /// Builds a fresh list each call, so callers get a snapshot that later changes to
        /// m_components do not affect. Only physical devices that reported at least one version
        /// appear here.
        /// </summary>
        public ReadOnlyCollection<ulong> PhysicalDevices
        {
            get
            {
                List<ulong> physicalDeviceIds = new List<ulong>();

                foreach (ulong physicalDeviceId in m_components.Keys)
                {
                    physicalDeviceIds.Add(physicalDeviceId);
                }

                return new ReadOnlyCollection<ulong>(physicalDeviceIds);
            }
        }

        /// <summary>
        /// Null until the first SetComponents call that finds a main physical device.
        /// </summary>
        public ListViewItem ListItem
        {
            get
            {
                return m_hostListViewItem;
            }
        }
        #endregion

        #region Overrides

        /// <summary>
        /// Disposes the host progress bar and every ComponentStatus, then the base in the finally
        /// block so base cleanup runs even if a child Dispose throws. The host row stays in the
        /// list view and m_components is not cleared.
        /// </summary>
        protected override void Dispose(bool disposing) // This runs in a memory critical state - no new object allocations 
        {
            try
            {
                if (false == Disposed)
                {
                    if (disposing)
                    {
                        if (null != m_progressBar)
                        {
                            m_progressBar.Dispose();
                            m_progressBar = null;
                        }

                        foreach (ulong physicalId in m_components.Keys)
                        {
                            foreach (ComponentStatus componentStatus in m_components[physicalId].Values)
                            {
                                componentStatus.Dispose();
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

        #endregion

        #region Constructor
        /// <summary>
        /// Only stores the arguments; no row or progress bar exists until SetComponents is called.
        /// </summary>
        public HostStatus(EXListView lvCollapsed, EXListView lvComplete, ReadOnlyCollection<OmneoComponent> supportedComponents, bool bAdvancedMode)
        {
            m_lvCollapsed = lvCollapsed;
            m_lvComplete = lvComplete;
            m_supportedComponents = supportedComponents;
            m_bAdvancedMode = bAdvancedMode;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Folds the event's physical devices into one connection status and picks a main device,
        /// then creates or refreshes the host row from it and adds or updates a ComponentStatus for
        /// each version. With no physical devices the method changes nothing, not even the
        /// supported colouring.
        /// </summary>
        public void SetComponents(LogicalDeviceDiscoveryEventArgs e)
        {
            PhysicalDevice mainPhysicalDevice = null;
            PhysicalDevice tempDevice = null;
            // Starting value; a failure reported by any physical device below overrides it.
            FirmwareUploadConnectionStatus connectionStatus = e.DiscoveredDevice.IsPartiallyDiscovered ?
                FirmwareUploadConnectionStatus.PartiallyDiscovered : FirmwareUploadConnectionStatus.Idle;

            foreach (PhysicalDevice epd in e.DiscoveredDevice.PhysicalDevices.Values)
            {
                tempDevice = epd;

                // FailedToConnect outranks FailedToRetrieveInformation whatever the order. Devices
                // reporting [FailedToRetrieveInformation, FailedToConnect] or the reverse both end
                // as FailedToConnect.
                if (FirmwareUploadConnectionStatus.FailedToConnect == epd.DeviceConnectionStatus)
                {
                    connectionStatus = FirmwareUploadConnectionStatus.FailedToConnect;
                }
                else if (FirmwareUploadConnectionStatus.FailedToRetrieveInformation == epd.DeviceConnectionStatus
             && FirmwareUploadConnectionStatus.FailedToConnect != connectionStatus)
                {
                    connectionStatus = FirmwareUploadConnectionStatus.FailedToRetrieveInformation;
                }

                // The loop does not break, so if several devices match the leading model id, the
                // last one enumerated becomes the main device.
                if (epd.ModelId == e.DiscoveredDevice.LeadingModelId)
                {
                    mainPhysicalDevice = epd;
                }
            }

            // Without a model id match, the last enumerated device is used so a row can still be
            // built.
            mainPhysicalDevice = null != mainPhysicalDevice ? mainPhysicalDevice : tempDevice;

            if (null != mainPhysicalDevice)
            {
                // The first call builds the row and bar; later calls update the existing row in
                // place.
                if (null == m_hostListViewItem)
                {
                    m_hostListViewItem = new ListViewItem(mainPhysicalDevice.DeviceName);
                    m_hostListViewItem.Tag = e.DiscoveredDevice.LogicalDeviceId;
                    // Sub-items must be added in exactly this order, because the update branch,
                    // UpdateStatus and SetSupported address the columns by fixed index.
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(UploadHelpers.GetDomainFromHostName(mainPhysicalDevice.Hostname)));
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(mainPhysicalDevice.SerialNumber));
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(mainPhysicalDevice.UserInventoryCode));
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(mainPhysicalDevice.Role));
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(mainPhysicalDevice.IPAddress));
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(string.Format(CultureInfo.InvariantCulture, "{0}", mainPhysicalDevice.Port)));
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(UploadHelpers.MACAddressUInt64ToString(mainPhysicalDevice.MACaddress)));
                    // The column at index 8 is added blank here and cleared again on every
                    // refresh.
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(string.Empty));

                    // The version shown is the first DSP or TFT entry, else the first NATBOOT
                    // entry, else the first entry of any kind; a null or empty list leaves
                    // Unknown. For [NATBOOT 1.2.3, TFT 2.5.10] the TFT entry wins and shows as
                    // 2.05.0010.
                    string mainVersion = Properties.Resources.Unknown;
                    bool bMainVersionFound = false;

                    // only if the version string contains valid data
                    if (null != mainPhysicalDevice.Versions)
                    {
                        foreach (OcaVersion version in mainPhysicalDevice.Versions)
                        {
                            // Its either a DSP or TFT but not both if no TFT try for DSP
                            if ((OcaComponent.OCC_COMPONENT_DSP == version.Component) || (OcaComponent.OCC_COMPONENT_TFT == version.Component))
                            {
                                mainVersion = CreateVersionString(version);
                                bMainVersionFound = true;
                                break;
                            }
                        }

                        if (false == bMainVersionFound)
                        {
                            foreach (OcaVersion version in mainPhysicalDevice.Versions)
                            {
                                // falling back to boot code look here
                                if (OcaComponent.OCC_COMPONENT_NATBOOT == version.Component)
                                {
                                    mainVersion = CreateVersionString(version);
                                    bMainVersionFound = true;
                                    break;
                                }
                            }

                            if (false == bMainVersionFound && mainPhysicalDevice.Versions.Count > 0)
                            {
                                mainVersion = CreateVersionString(mainPhysicalDevice.Versions[0]);
                            }
                        }
                    }

                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(mainVersion));
                    // An empty current text is passed, so an Idle connection shows StatusIdle and
                    // any other folded status shows its own text.
                    m_hostListViewItem.SubItems.Add(new EXListViewSubItem(CreateDeviceStatusString(string.Empty, FirmwareUploadStatus.Idle, connectionStatus)));
                    // This sub-item hosts the progress bar control in column 11; AddItem below
                    // receives both the bar and this sub-item.
                    EXControlListViewSubItem exProgressBarsubItem = new EXControlListViewSubItem();
                    m_hostListViewItem.SubItems.Add(exProgressBarsubItem);

                    // A 0 to 100 range makes Progress a percentage; the bar's Tag points back to
                    // its row.
                    m_progressBar = new ProgressBar();
                    m_progressBar.Tag = m_hostListViewItem;
                    m_progressBar.Minimum = 0;
                    m_progressBar.Maximum = 100;
                    m_progressBar.Step = 1;

                    // The add is bracketed by BeginUpdate and EndUpdate so the list repaints once
                    // rather than during the insert.
                    m_lvCollapsed.BeginUpdate();
                    m_lvCollapsed.AddItem(m_hostListViewItem, m_progressBar, exProgressBarsubItem);
                    m_lvCollapsed.EndUpdate();
                }
                else
                {
                    // Name, domain, serial and IP are overwritten only when the new value is
                    // non-empty, so a rediscovery with partial data keeps what was known before.
                    if (false == string.IsNullOrEmpty(mainPhysicalDevice.DeviceName))
                    {
                        m_hostListViewItem.SubItems[LOCATION_LEADING_MODELID].Text = mainPhysicalDevice.DeviceName;
                    }

                    string host= UploadHelpers.GetDomainFromHostName(mainPhysicalDevice.Hostname);
                    if (false == string.IsNullOrEmpty(host))
                    {
                        m_hostListViewItem.SubItems[1].Text = host;
                    }

                    if (false == string.IsNullOrEmpty(mainPhysicalDevice.SerialNumber))
                    {
                        m_hostListViewItem.SubItems[2].Text = mainPhysicalDevice.SerialNumber;
                    }

                    // overrides old text 
                    m_hostListViewItem.SubItems[3].Text = mainPhysicalDevice.UserInventoryCode;
                    m_hostListViewItem.SubItems[4].Text = mainPhysicalDevice.Role;

                    if (false == string.IsNullOrEmpty(mainPhysicalDevice.IPAddress))
                    {
                        m_hostListViewItem.SubItems[5].Text = mainPhysicalDevice.IPAddress;
                    }

                    // A port or MAC of zero is treated as unknown and leaves the previous text in
                    // place.
                    if (0 != mainPhysicalDevice.Port)
                    {
                        m_hostListViewItem.SubItems[6].Text = string.Format(CultureInfo.InvariantCulture, "{0}", mainPhysicalDevice.Port);
                    }

                    if (0 != mainPhysicalDevice.MACaddress)
                    {
                        m_hostListViewItem.SubItems[7].Text = UploadHelpers.MACAddressUInt64ToString(mainPhysicalDevice.MACaddress);
                    }

                    m_hostListViewItem.SubItems[8].Text = string.Empty;

                    // Same selection order as when the row is first built: DSP or TFT, then
                    // NATBOOT, then the first entry, else Unknown.
                    string mainVersion = Properties.Resources.Unknown;
                    bool bMainVersionFound = false;

                    // only if the version string contains valid data
                    if (null != mainPhysicalDevice.Versions)
                    {
                        foreach (OcaVersion version in mainPhysicalDevice.Versions)
                        {
                            // Its either a DSP or TFT but not both if no TFT try for DSP
                            if ((OcaComponent.OCC_COMPONENT_DSP == version.Component) || (OcaComponent.OCC_COMPONENT_TFT == version.Component))
                            {
                                mainVersion = CreateVersionString(version);
                                bMainVersionFound = true;
                                break;
                            }
                        }

                        if (false == bMainVersionFound)
                        {
                            foreach (OcaVersion version in mainPhysicalDevice.Versions)
                            {
                                // falling back to boot code look here
                                if (OcaComponent.OCC_COMPONENT_NATBOOT == version.Component)
                                {
                                    mainVersion = CreateVersionString(version);
                                    bMainVersionFound = true;
                                    break;
                                }
                            }

                            if (false == bMainVersionFound && mainPhysicalDevice.Versions.Count > 0)
                            {
                                mainVersion = CreateVersionString(mainPhysicalDevice.Versions[0]);
                            }

                        }
                    }

                    m_hostListViewItem.SubItems[9].Text = mainVersion;

                    // The current status text is passed in so that text left by an upload is kept
                    // while the connection is Idle. If the column reads the StatusFinished text
                    // and the connection is Idle, it stays; if it reads the StatusFailedToConnect
                    // text and the connection is now Idle, it reverts to StatusIdle.
                    m_hostListViewItem.SubItems[10].Text = CreateDeviceStatusString(m_hostListViewItem.SubItems[10].Text, FirmwareUploadStatus.Idle, connectionStatus);
                }

                // Runs for every physical device, not only the main one, so each device's versions
                // get component entries.
                foreach (PhysicalDevice physicalDevice in e.DiscoveredDevice.PhysicalDevices.Values)
                {
                    // keeps track of whats being supplied so tell us what isn't cause thats 
                    // possibly useful
                    List<OmneoComponent> initilizedComponents = new List<OmneoComponent>();
                    if (null != physicalDevice.Versions)
                    {
                        foreach (OcaVersion version in physicalDevice.Versions)
                        {
                            bool supported = false;
                            OmneoComponent component = version.Component;
                            if (false == initilizedComponents.Contains(component))
                            {
                                initilizedComponents.Add(component);
                            }

                            // The inner map is created only once a device reports a version, so a
                            // device with a null or empty list never gets a key.
                            if (false == m_components.ContainsKey(physicalDevice.PhysicalDeviceId))
                            {
                                m_components.Add(physicalDevice.PhysicalDeviceId, new Dictionary<OmneoComponent, ComponentStatus>());
                            }

                            // A component already known for this device is refreshed in place and
                            // no new entry is created. Its port text always comes from the main
                            // physical device's port.
                            if(m_components[physicalDevice.PhysicalDeviceId].ContainsKey(component))
                            {
                                m_components[physicalDevice.PhysicalDeviceId][component].Version = CreateVersionString(version);
                                m_components[physicalDevice.PhysicalDeviceId][component].Port = string.Format(CultureInfo.InvariantCulture, "{0}", mainPhysicalDevice.Port);
                                continue;
                            }
                            //if the requested UI is on DSP or TFT, assume physicalDevice.Versions is members of the same logicaldevice, and if we have the machine, we want it
                            if (OmneoComponent.NatBoot == component && (m_supportedComponents.Contains(OmneoComponent.Tft) || m_supportedComponents.Contains(OmneoComponent.Dsp)))
                            {
                                supported = true;
                            }
                            else
                            {
                                // Apart from the NatBoot case above, a component is supported only
                                // if it is itself in the supported list.
                                supported = m_supportedComponents.Contains(component);
                            }

                            // The new entry gets the complete list view and the advanced mode
                            // flag; because of the ContainsKey check above, this Add never meets a
                            // duplicate key.
                            m_components[physicalDevice.PhysicalDeviceId].Add(component,
                                                                                new ComponentStatus(physicalDevice,
                                                                                                    version,
                                                                                                    m_lvComplete,
                                                                                                    supported,
                                                                                                    m_bAdvancedMode));


                        }
                    }

                    // For the main device the version column is worked out again with the same
                    // selection order, giving the same text it received above.
                    if (m_hostListViewItem != null)
                    {
                        string mainVersion = Properties.Resources.Unknown;

                        if (mainPhysicalDevice == physicalDevice)
                        {
                            bool bMainVersionFound = false;

                            // only if the version string contains valid data
                            if (null != physicalDevice.Versions)
                            {
                                foreach (OcaVersion version in physicalDevice.Versions)
                                {
                                    // Its either a DSP or TFT but not both if no TFT try for DSP
                                    if ((OcaComponent.OCC_COMPONENT_DSP == version.Component) || (OcaComponent.OCC_COMPONENT_TFT == version.Component))
                                    {
                                        mainVersion = CreateVersionString(version);
                                        bMainVersionFound = true;
                                        break;
                                    }
                                }

                                if (false == bMainVersionFound)
                                {
                                    if (null != physicalDevice.Versions)
                                    {
                                        foreach (OcaVersion version in physicalDevice.Versions)
                                        {
                                            // falling back to boot code look here
                                            if (OcaComponent.OCC_COMPONENT_NATBOOT == version.Component)
                                            {
                                                mainVersion = CreateVersionString(version);
                                                bMainVersionFound = true;
                                                break;
                                            }
                                        }

                                        if (false == bMainVersionFound && physicalDevice.Versions.Count > 0)
                                        {
                                            mainVersion = CreateVersionString(physicalDevice.Versions[0]);
                                        }
                                    }

                                    // Written only on the path where no DSP or TFT entry exists;
                                    // when one exists, the value set above is left in place.
                                    m_hostListViewItem.SubItems[9].Text = mainVersion;
                                }

                            }
                        }

                    }
                }
                // The flag is set first because SetSupported does nothing without it; this call
                // recolours the host row for the components just added.
                m_bSupportedUpdateNeeded = true;
                SetSupported();
            }
        }

        /// <summary>
        /// Takes each component row out of its list view but keeps every entry in m_components,
        /// undisposed. A later SetComponents therefore finds those components already present and
        /// only updates their version and port.
        /// </summary>
        public void RemoveAllComponents()
        {
            if (null != m_components)
            {
                foreach (Dictionary<OmneoComponent, ComponentStatus> physicalDeviceComponents in m_components.Values)
                {
                    foreach (ComponentStatus componentStatus in physicalDeviceComponents.Values)
                    {
                        componentStatus.Remove();
                    }
                }
            }
        }

        /// <summary>
        /// Returns true when some entry received the status. An exact component match is tried
        /// first. A Tft or Dsp request falls back to the device's NatBoot entry, and a NatBoot
        /// request falls back to Dsp, then Tft. For a device holding only NatBoot, a Tft status
        /// lands on NatBoot. Otherwise a warning is logged and false returned.
        /// </summary>
        public bool SetComponentStatus(ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status)
        {
            bool set = false;

            if (m_components.ContainsKey(physicalDeviceId))
            {
                if (m_components[physicalDeviceId].ContainsKey(component))
                {
                    m_components[physicalDeviceId][component].Status = status;
                    set = true;
                }
                else if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.NatBoot)
                    && (OmneoComponent.Tft == component || OmneoComponent.Dsp == component))
                {
                    m_components[physicalDeviceId][OmneoComponent.NatBoot].Status = status;
                    set = true;
                }
                else if (OmneoComponent.NatBoot == component)
                {
                    if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Dsp))
                    {
                        m_components[physicalDeviceId][OmneoComponent.Dsp].Status = status;
                        set = true;
                    }
                    else if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Tft))
                    {
                        m_components[physicalDeviceId][OmneoComponent.Tft].Status = status;
                        set = true;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("SetComponentStatus m_components with physId {0} component {1} not found {2}", physicalDeviceId, component, status);
                    }
                }
                else
                {
                    OcfHostInterface.LogWarning("SetComponentStatus m_components with physId {0} component {1} not found {2}", physicalDeviceId, component, status);
                }
            }
            else
            {
                // An unknown physical device id is logged, not thrown, so callers must check the
                // return value.
                OcfHostInterface.LogWarning("SetComponentStatus m_components physId not found {0} {1} {2}", physicalDeviceId, component, status);
            }

            return set;
        }

        /// <summary>
        /// Uses the same lookup and fallback order as SetComponentStatus, but a request matching
        /// nothing is dropped silently with no log and no result.
        /// </summary>
        public void SetComponentProgress(ulong physicalDeviceId, OmneoComponent component, double progress)
        {
            if (m_components.ContainsKey(physicalDeviceId))
            {
                if (m_components[physicalDeviceId].ContainsKey(component))
                {
                    m_components[physicalDeviceId][component].Progress = progress;
                }
                else if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.NatBoot)
                    && (OmneoComponent.Tft == component || OmneoComponent.Dsp == component))
                {
                    m_components[physicalDeviceId][OmneoComponent.NatBoot].Progress = progress;
                }
                else if (OmneoComponent.NatBoot == component)
                {
                    if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Dsp))
                    {
                        m_components[physicalDeviceId][OmneoComponent.Dsp].Progress = progress;
                    }
                    else if (m_components[physicalDeviceId].ContainsKey(OmneoComponent.Tft))
                    {
                        m_components[physicalDeviceId][OmneoComponent.Tft].Progress = progress;
                    }
                }
            }
        }

        /// <summary>
        /// Recolours the host row only if SetComponents or ChangeSupportedComponents has set the
        /// update flag since the last recolour; otherwise it only clears the flag.
        /// </summary>
        public void Refresh()
        {
            SetSupported();
        }

        /// <summary>
        /// Replaces the supported list and reapplies each entry's Supported flag at once, which
        /// recolours the component rows. The host row waits for the next Refresh. With [NatBoot]
        /// supported, existing Tft and Dsp entries become supported through the second rule, which
        /// SetComponents does not apply to new entries.
        /// </summary>
        public void ChangeSupportedComponents(ReadOnlyCollection<OmneoComponent> supportedComponents)
        {
            m_supportedComponents = supportedComponents;

            foreach (ulong physicalDeviceId in m_components.Keys)
            {
                foreach (KeyValuePair<OmneoComponent, ComponentStatus> pair in m_components[physicalDeviceId])
                {
                    if (OmneoComponent.NatBoot == pair.Key && (m_supportedComponents.Contains(OmneoComponent.Tft) || m_supportedComponents.Contains(OmneoComponent.Dsp)))
                    {
                        pair.Value.Supported = true;
                    }
                    else if (m_supportedComponents.Contains(OmneoComponent.NatBoot) && (OmneoComponent.Tft == pair.Key || OmneoComponent.Dsp == pair.Key))
                    {
                        pair.Value.Supported = true;
                    }
                    else
                    {
                        pair.Value.Supported = m_supportedComponents.Contains(pair.Key);
                    }
                }
            }
            m_bSupportedUpdateNeeded = true;
        }

        #endregion

        #region Event Hanlders
        #endregion

        #region Private Methods

        /// <summary>
        /// Writes the text and colours of the status column and shows or hides the bar. Waiting
        /// zeroes both bar and stored progress. Active only shows the bar. Failed and Finished hide
        /// it but keep its value. Idle shows the connection state with the bar hidden and zeroed.
        /// Any status not listed leaves the row as it is.
        /// </summary>
        private void UpdateStatus()
        {
            switch (m_totalStatus)
            {
                case FirmwareUploadStatus.Waiting:
                    m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusWaiting;
                    m_hostListViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                    m_hostListViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                    m_progressBar.Visible = false;
                    m_progressBar.Value = 0;
                    m_progress = 0.0;
                    break;
                case FirmwareUploadStatus.Active:
                    m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusActive;
                    m_hostListViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                    m_hostListViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                    m_progressBar.Visible = true;
                    break;
                case FirmwareUploadStatus.Failed:
                    m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusFailed;
                    m_hostListViewItem.SubItems[10].BackColor = Constants.StatusFailedBackColor;
                    m_hostListViewItem.SubItems[10].ForeColor = Constants.StatusFailedForeColor;
                    m_progressBar.Visible = false;
                    break;
                case FirmwareUploadStatus.Finished:
                    m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusFinished;
                    m_hostListViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                    m_hostListViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                    m_progressBar.Visible = false;
                    break;
                case FirmwareUploadStatus.Idle:
                    // Only the two connection failures get failure colours; ConnectionLost and
                    // PartiallyDiscovered keep the normal colours.
                    switch (m_physicalDeviceStatus)
                    {
                        case FirmwareUploadConnectionStatus.ConnectionLost:
                            m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusLost;
                            m_hostListViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                            m_hostListViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;
                        case FirmwareUploadConnectionStatus.FailedToConnect:
                            m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusFailedToConnect;
                            m_hostListViewItem.SubItems[10].BackColor = Constants.StatusFailedBackColor;
                            m_hostListViewItem.SubItems[10].ForeColor = Constants.StatusFailedForeColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;
                        case FirmwareUploadConnectionStatus.FailedToRetrieveInformation:
                            m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusFailedToRetrieveInformation;
                            m_hostListViewItem.SubItems[10].BackColor = Constants.StatusFailedBackColor;
                            m_hostListViewItem.SubItems[10].ForeColor = Constants.StatusFailedForeColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;
                        case FirmwareUploadConnectionStatus.PartiallyDiscovered:
                            m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusPartiallyDiscovered;
                            m_hostListViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                            m_hostListViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;
                        default:
                            m_hostListViewItem.SubItems[10].Text = Properties.Resources.StatusIdle;
                            m_hostListViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                            m_hostListViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                            m_progressBar.Visible = false;
                            m_progressBar.Value = 0;
                            break;
                    }
                    break;
            }

        }

        /// <summary>
        /// The host row is drawn in the supported colour when any component of any physical device
        /// is supported, and in the unsupported colour when none is, including when m_components is
        /// empty. The break ends only the inner loop; the outer loop carries on, but the result
        /// cannot change once found.
        /// </summary>
        private void SetSupported()
        {
            if (m_bSupportedUpdateNeeded)
            {
                bool supported = false;

                foreach (ulong physicalDeviceId in m_components.Keys)
                {
                    foreach (ComponentStatus componentStatus in m_components[physicalDeviceId].Values)
                    {
                        if (componentStatus.Supported)
                        {
                            supported = true;
                            break;
                        }
                    }
                }

                if (null != m_hostListViewItem)
                {
                    foreach (ListViewItem.ListViewSubItem item in m_hostListViewItem.SubItems)
                    {
                        item.ForeColor = supported ? Constants.SupportedColor : Constants.UnsupportedColor;
                    }

                    // Recolouring every sub-item above would hide the failure colour, so it is put
                    // back on the status column; only the overall Failed status is restored this
                    // way.
                    if (FirmwareUploadStatus.Failed == m_totalStatus)
                    {
                        // change it back
                        m_hostListViewItem.SubItems[10].ForeColor = Constants.StatusFailedForeColor;
                    }
                }
            }

            // Cleared whether or not any work was done, so repeated calls recolour only once per
            // flag set.
            m_bSupportedUpdateNeeded = false;
        }

        /// <summary>
        /// To convert the os and optional binary version in to the following format.
        /// 
        /// major.minor.build
        /// 
        /// resulting in something like the following:
        /// 
        /// 1.32.0002
        /// 
        /// </summary>
        /// <param name="version"> The optional binary version</param>
        /// <returns> string of the version in the format of major.minor.built</returns>
        private static string CreateVersionString(OcaVersion version)
        {
            // D2 and D4 pad with leading zeros but never truncate: Major 1, Minor 5, Build 23
            // gives 1.05.0023, and Minor 123 prints in full as 1.123.0023.
            return string.Format(CultureInfo.InvariantCulture, "{0}.{1:D2}.{2:D4}", version.Major, version.Minor, version.Build);
        }

        /// <summary>
        /// Only the Idle upload status is handled; any other status returns an empty string. With
        /// an Idle connection, an empty current text or one of the three discovery texts, compared
        /// ordinally ignoring case, becomes StatusIdle. A PartiallyDiscovered or failed connection
        /// gives that state's text. In any other case the current text is returned unchanged.
        /// </summary>
        private static string CreateDeviceStatusString(string current, FirmwareUploadStatus status, FirmwareUploadConnectionStatus connectionStatus)
        {
            // The column is prepopulated, now waiting for the message.
            string deviceText = string.Empty;

            switch (status)
            {
                case FirmwareUploadStatus.Idle:

                    // * fix the topmost this thing would not be able to tell 
                    // the difference between a target after its been uploaded
                    // and still displayed as waiting and not actively connected
                    if ((string.IsNullOrEmpty(current) ||
                        0 == string.Compare(current, Properties.Resources.StatusFailedToConnect, StringComparison.OrdinalIgnoreCase) ||
                        0 == string.Compare(current, Properties.Resources.StatusFailedToRetrieveInformation, StringComparison.OrdinalIgnoreCase) ||
                        0 == string.Compare(current, Properties.Resources.StatusPartiallyDiscovered, StringComparison.OrdinalIgnoreCase))
                        && FirmwareUploadConnectionStatus.Idle == connectionStatus)
                    {
                        deviceText = Properties.Resources.StatusIdle;
                    }
                    else if (FirmwareUploadConnectionStatus.PartiallyDiscovered == connectionStatus)
                    {
                        deviceText = Properties.Resources.StatusPartiallyDiscovered;
                    }
                    else if (FirmwareUploadConnectionStatus.FailedToConnect == connectionStatus)
                    {
                        deviceText = Properties.Resources.StatusFailedToConnect;
                    }
                    else if (FirmwareUploadConnectionStatus.FailedToRetrieveInformation == connectionStatus)
                    {
                        deviceText = Properties.Resources.StatusFailedToRetrieveInformation;
                    }
                    else
                    {
                        // Reached when the connection is Idle and the column holds text from an
                        // upload, so that text survives rediscovery.
                        deviceText = current;
                    }
                    break;
            }

            return deviceText;
        }
        #endregion

        #region Nested Classes
        private partial class ComponentStatus : BaseClass
        {
            #region Variables

            /// <summary>
            /// Stored on every Progress assignment, even when advanced mode stops the bar from
            /// being drawn.
            /// </summary>
            private double m_progress = 0.0;
            private ProgressBar m_progressBar = null;
            /// <summary>
            /// The list this row is removed from by Remove; HostStatus passes its complete list
            /// view.
            /// </summary>
            private EXListView m_componentListView = null;
            /// <summary>
            /// The component row; its status, port and version columns use the same indexes as the
            /// host row: 10, 6 and 9.
            /// </summary>
            private ListViewItem m_listViewItem = null;
            private bool m_bSupported = false;
            private FirmwareUploadStatus m_uploadStatus = FirmwareUploadStatus.Idle;
            /// <summary>
            /// When false, version, port and progress updates are not written to the row.
            /// </summary>
            private bool m_bAdvancedMode;
            #endregion

            #region Properties
            /// <summary>
            /// The setter recolours every sub-item even when the value is unchanged, and unlike
            /// SetSupported it does not put back a failure colour on the status column.
            /// </summary>
            internal bool Supported
            {
                get
                {
                    return m_bSupported;
                }

                set
                {
                    m_bSupported = value;
                    
                    foreach (ListViewItem.ListViewSubItem item in m_listViewItem.SubItems)
                    {
                        item.ForeColor = value ? Constants.SupportedColor : Constants.UnsupportedColor;
                    }
                }
            }

            /// <summary>
            /// Write-only; outside advanced mode the value is dropped and the version column is
            /// left as it is.
            /// </summary>
            internal string Version
            {
                set
                {
                    if (m_bAdvancedMode)
                        m_listViewItem.SubItems[9].Text = value;
                }
            }

            /// <summary>
            /// Write-only; outside advanced mode the port column is never written.
            /// </summary>
            internal string Port
            {
                set
                {
                    if (m_bAdvancedMode)
                        m_listViewItem.SubItems[6].Text = value;
                }
            }

            /// <summary>
            /// Acts only when the status changes. It maps each upload status to text, colours and
            /// bar visibility as the host row does, except that Idle always shows StatusIdle, since
            /// a component has no connection state here.
            /// </summary>
            internal FirmwareUploadStatus Status
            {
                set
                {
                    if (value != m_uploadStatus)
                    {
                        m_uploadStatus = value;

                        switch (m_uploadStatus)
                        {
                            case FirmwareUploadStatus.Waiting:
                                m_listViewItem.SubItems[10].Text = Properties.Resources.StatusWaiting;
                                m_listViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = false;
                                m_progressBar.Value = 0;
                                m_progress = 0.0;
                                break;
                            case FirmwareUploadStatus.Active:
                                m_listViewItem.SubItems[10].Text = Properties.Resources.StatusActive;
                                m_listViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = true;
                                break;
                            case FirmwareUploadStatus.Failed:
                                m_listViewItem.SubItems[10].Text = Properties.Resources.StatusFailed;
                                m_listViewItem.SubItems[10].BackColor = Constants.StatusFailedBackColor;
                                m_listViewItem.SubItems[10].ForeColor = Constants.StatusFailedForeColor;
                                m_progressBar.Visible = false;
                                break;
                            case FirmwareUploadStatus.Finished:
                                m_listViewItem.SubItems[10].Text = Properties.Resources.StatusFinished;
                                m_listViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = false;
                                break;
                            case FirmwareUploadStatus.Idle:
                                m_listViewItem.SubItems[10].Text = Properties.Resources.StatusIdle;
                                m_listViewItem.SubItems[10].BackColor = Constants.StatusOKBackColor;
                                m_listViewItem.SubItems[10].ForeColor = Constants.SupportedColor;
                                m_progressBar.Visible = false;
                                m_progressBar.Value = 0;
                                break;
                        }
                    }
                }
            }

            /// <summary>
            /// Uses the same throttling as the host Progress: the bar is written only when the
            /// value passes it by more than one or falls below it, and then truncated, so 57.9 over
            /// a bar at 56 shows 57.
            /// </summary>
            internal double Progress
            {
                set
                {
                    m_progress = value;
                    if (m_bAdvancedMode)
                    {
                        // reducing to a min of 1 redraw a percent easing the load on the GPU
                        if ((m_progress > m_progressBar.Value + 1) || (m_progress < m_progressBar.Value))
                        {
                            m_progressBar.Value = (int)m_progress;
                        }
                    }
                }
            }

            #endregion

            // This runs in a memory critical state - no new object allocations 
            protected override void Dispose(bool disposing) 
            {
                // Disposes only the progress bar; the row stays in its list view until Remove is
                // called. Base cleanup runs in the finally block even if the bar's Dispose throws.
                try
                {
                    if (false == Disposed)
                    {
                        if (disposing)
                        {
                            if (null != m_progressBar)
                            {
                                m_progressBar.Dispose();
                                m_progressBar = null;
                            }
                        }
                    }
                }
                finally
                {
                    base.Dispose(disposing);
                }
            }

            #region Public Methods
            /// <summary>
            /// Called from RemoveAllComponents; it takes the row out of the list view and leaves
            /// the progress bar and this object undisposed.
            /// </summary>
            internal void Remove()
            {
                m_componentListView.RemoveItem(m_listViewItem);
            }
            #endregion
        }
        #endregion
    }
}
