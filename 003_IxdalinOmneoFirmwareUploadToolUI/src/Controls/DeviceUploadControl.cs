using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows.Forms;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    /// <summary>
    /// Control to view audio devices and their upload progress
    /// </summary>
    public partial class DeviceUploadControl : UserControl
    {
        #region Member Variables

        /// <summary>
        /// Store the supported components types
        /// </summary>
        private ReadOnlyCollection<OmneoComponent> m_supportedComponents = null;

        /// <summary>
        /// Store if the columns are visible
        /// </summary>
        private bool[] m_colsVisible = null;

        /// <summary>
        /// Store if all components need to be displayed
        /// </summary>
        private bool m_showAllComponents = false;

        /// <summary>
        /// Store the dictionary with the Physical devices and their associated statuses
        /// </summary>
        private Dictionary<ulong, HostStatus> m_physicalDevices = new Dictionary<ulong, HostStatus>();

        /// <summary>
        /// Store the dictionary with the Physical devices and their associated Logical Device Id
        /// </summary>
        private Dictionary<ulong, ulong> m_logicalDeviceIds = new Dictionary<ulong, ulong>();

        /// <summary>
        /// Store the list of the selected physical devices when the all components is selected
        /// </summary>
        private List<ulong> m_selectedPhysicalDevices = null;

        /// <summary>
        /// Store the list of the selected logical device ids and their associated statuses
        /// </summary>
        private List<ulong> m_selectedLogicalDevices = null;

        /// <summary>
        /// Used the store the list of partial discovered logical devices.
        /// </summary>
        private List<ulong> m_partiallyDiscoveredLogicalDevices = null;

        /// <summary>
        /// Used the store the list of failed discovered logical devices.
        /// </summary>
        private List<ulong> m_failedDiscoveredLogicalDevices = null;

        /// <summary>
        /// Holds whether the user level changed to expert or not.
        /// </summary>
        private bool m_useAdvancedMode;

        #endregion

        #region Public Custom EventHandlers

        /// <summary>
        /// Column size changed event
        /// </summary>
        public event EventHandler<FirmwareColumnSizeChangedEventArgs> ColumnSizeChanged = null;

        /// <summary>
        /// Column header clicked event.
        /// </summary>
        public event EventHandler<FirmwareColumnClickEventArgs> ColumnHeaderClicked = null;

        /// <summary>
        /// Selection change event.
        /// </summary>
        public event EventHandler SelectedIndexChanged = null;

        #endregion

        #region Public Functions

        /// <summary>
        /// Gets an integer with the number of devices currently in the control
        /// </summary>
        public Int32 Devices
        {
            get { return m_physicalDevices.Count; }
        }

        /// <summary>
        /// Gets the supported omneo types that are set for display
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> SupportedComponents
        {
            get { return m_supportedComponents; }
        }

        /// <summary>
        /// Gets whether or not at least one component of any audio devices has been selected in the control
        /// </summary>
        public Boolean ItemsSelected
        {
            get
            {
                // Each display mode has its own selection list, so only the list for the current
                // mode is checked.
                return this.m_showAllComponents ? m_selectedPhysicalDevices.Count > 0 : m_selectedLogicalDevices.Count > 0;
            }
        }

        /// <summary>
        /// Determines if the selected items are valid for an upload operation
        /// </summary>
        public Boolean AreSelectedItemsUploadable
        {
            get
            {
                bool rc = true;
                // In the collapsed view, a selection containing any partially discovered or failed
                // logical device blocks the whole upload, not just that device.
                if (this.m_showAllComponents == false)
                {
                    rc = m_selectedLogicalDevices.Count > 0; //only allow an upload to continue if at least one item is selected

                    if (rc == true) //if a valid logical device Id is selected, check for invalid items in the selection
                    {
                        foreach (ulong logicalDeviceId in m_partiallyDiscoveredLogicalDevices)
                        {
                            if (m_selectedLogicalDevices.Contains(logicalDeviceId))
                            {
                                rc = false;
                                break;
                            }
                        }
                    }

                    if (rc == true) //if a valid logical device Id is selected, check for invalid items in the selection
                    {
                        foreach (ulong logicalDeviceId in m_failedDiscoveredLogicalDevices)
                        {
                            if (m_selectedLogicalDevices.Contains(logicalDeviceId))
                            {
                                rc = false;
                                break;
                            }
                        }
                    }

                }
                else
                {
                    // In the all-components view only a non-empty selection is required. The
                    // partial and failed lists are not checked there.
                    rc = m_selectedPhysicalDevices.Count > 0;
                }

                return rc;
            }
        }

        /// <summary>
        /// Gets whether a refresh of the list views is required
        /// </summary>
        public bool RefreshRequired
        {
            get
            {
                bool refreshRequired = this.m_lvCollapsed.RefreshRequired;
                // The all-components view is only consulted in advanced mode.
                if (!refreshRequired && this.m_useAdvancedMode)
                {
                    refreshRequired = this.m_lvAllComponents.RefreshRequired;
                }
                return refreshRequired;
            }
        }

        /// <summary>
        /// Return a collection of Logical Device Ids that are currently selected.
        /// If the all components display is selected, then it will return the Logical Device Id of the selected component
        /// </summary>
        public ReadOnlyCollection<UInt64> SelectedDevices
        {
            get
            {
                List<UInt64> rc = new List<UInt64>();

                if (this.m_showAllComponents)
                {
                    // Selected physical ids are turned into their logical ids, with duplicates
                    // removed, so several selected components of one device yield a single id.
                    // Physical ids that no longer have a mapping are skipped.
                    foreach (UInt64 physicalDeviceId in m_selectedPhysicalDevices)
                    {
                        if (m_logicalDeviceIds.ContainsKey(physicalDeviceId))
                        {
                            UInt64 logicalDeviceId = m_logicalDeviceIds[physicalDeviceId];
                            if (rc.Contains(logicalDeviceId) == false)
                            {
                                rc.Add(logicalDeviceId);
                            }
                        }
                    }
                }
                else
                {
                    foreach (UInt64 deviceId in m_selectedLogicalDevices)
                    {
                        if (rc.Contains(deviceId) == false)
                        {
                            rc.Add(deviceId);
                        }
                    }
                }

                return new ReadOnlyCollection<UInt64>(rc);
            }
        }

        /// <summary>
        /// Sets the display mode of the list view
        /// </summary>
        public Boolean ShowAllComponents
        {
            get { return m_showAllComponents; }
            set
            {
                this.m_showAllComponents = value;
                this.m_lvAllComponents.Visible = this.m_showAllComponents;
                this.m_lvCollapsed.Visible = !this.m_showAllComponents;
                // Selections are reapplied after switching, because each view keeps its own
                // selection state.
                this.UpdateListviewSelections();
            }
        }

        /// <summary>
        /// Gets if there are any items currently uploading/checking
        /// </summary>
        public Boolean Uploading
        {
            get
            {
                Boolean rc = false;
                foreach (HostStatus status in m_physicalDevices.Values)
                {
                    // Only Start and Checking count as busy; every other status counts as idle.
                    if (status.Status == FirmwareUploadStatus.Start || status.Status == FirmwareUploadStatus.Checking)
                    {
                        rc = true;
                        break;
                    }
                }

                return rc;
            }
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public DeviceUploadControl()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// User defined constructor with already selected devices in the list
        /// </summary>
        /// <param name="supportedComponents">A collection of supported component types</param>
        /// <param name="colWidths">The desired column widths</param>
        /// <param name="colsVisible">Which columns are visible</param>
        /// <param name="showAllComponents">If all components should be shown</param>
        /// <param name="useAdvancedMode">If the advanced (expert) mode is used</param>
        /// <param name="sortingColumn">List should be sorted by this column</param>
        /// <param name="sortingOrder"> Order of the column</param>
        public DeviceUploadControl(ReadOnlyCollection<OmneoComponent> supportedComponents, int[] colWidths, Boolean[] colsVisible, bool showAllComponents, bool useAdvancedMode, int sortingColumn, SortOrder sortingOrder)
        {
            if (colWidths == null)
            {
                throw new ArgumentNullException("colWidths");
            }
            if (colsVisible == null)
            {
                throw new ArgumentNullException("colsVisible");
            }

            this.InitializeComponent();

            this.m_supportedComponents = supportedComponents;

            this.m_colsVisible = colsVisible;
            this.m_showAllComponents = showAllComponents;
            this.m_useAdvancedMode = useAdvancedMode;

            //Load the columns, make sure they are resizable
            for (int i = 0; i < colWidths.Length; i++)
            {
                if (colsVisible[i])
                {
                    this.m_lvAllComponents.Columns[i].Width = colWidths[i];
                    // Index 8 is the component column. In the collapsed view it is always forced
                    // to zero width, so the collapsed list never shows it even when the flag for
                    // index 8 says visible.
                    if (Constants.LVComponentIndex != i)
                    {
                        this.m_lvCollapsed.Columns[i].Width = colWidths[i];
                    }
                    else
                    {
                        this.m_lvCollapsed.Columns[i].Width = 0;
                    }
                }
                else
                {
                    this.m_lvAllComponents.Columns[i].Width = 0;
                    this.m_lvCollapsed.Columns[i].Width = 0;
                }
            }

            if (this.m_useAdvancedMode)
            {
                this.m_lvAllComponents.SelectedIndexChanged += this.OnDevicesListViewIndexChanged;
                this.m_lvAllComponents.VirtualItemsSelectionRangeChanged += this.OnDevicesListViewVirtualItemsSelectionRangeChanged;

                this.m_lvAllComponents.ColumnWidthChanged += OnColumnWidthChanged;
                this.m_lvAllComponents.ColumnWidthChanging += OnColumnWidthChanging;
            }
            this.m_lvCollapsed.SelectedIndexChanged += this.OnDevicesListViewIndexChanged;
            this.m_lvCollapsed.VirtualItemsSelectionRangeChanged += this.OnDevicesListViewVirtualItemsSelectionRangeChanged;

            // Collapsed-view handlers are attached unconditionally, while the all-components
            // handlers above are attached only in advanced mode. UpdateListviewSelections attaches
            // handlers to both views later on regardless of mode.
            this.m_lvCollapsed.ColumnWidthChanged += OnColumnWidthChanged;
            this.m_lvCollapsed.ColumnWidthChanging += OnColumnWidthChanging;

            this.m_lvCollapsed.Visible = !this.m_showAllComponents;
            this.m_lvAllComponents.Visible = this.m_showAllComponents;

            this.m_selectedPhysicalDevices = new List<ulong>();
            this.m_selectedLogicalDevices = new List<ulong>();

            this.m_partiallyDiscoveredLogicalDevices = new List<ulong>();
            this.m_failedDiscoveredLogicalDevices = new List<ulong>();

            this.ChangeColumnSorting(sortingColumn, sortingOrder);
        }

        /// <summary>
        /// Change the supported component types
        /// Called when connecting to a different discovery instance
        /// </summary>
        /// <param name="supportedComponents">The supported components to change to</param>
        public void ChangeSupportedComponents(ReadOnlyCollection<OmneoComponent> supportedComponents)
        {
            // The new set is passed on to every existing HostStatus, so rows already shown are
            // updated as well.
            this.m_supportedComponents = supportedComponents;
            foreach (HostStatus hostStatus in m_physicalDevices.Values)
            {
                hostStatus.ChangeSupportedComponents(this.m_supportedComponents);
            }
        }

        /// <summary>
        /// Set a device to the control
        /// </summary>
        /// <param name="e">The event contains a LogicalDevice object with the audio device information to set on the control</param>
        public void SetDevice(LogicalDeviceDiscoveryEventArgs e)
        {
            if (e != null)
            {
                //If the device is not in the list of already discovered physical devices, create a new HostStatus
                if (!m_physicalDevices.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
                {
                    // m_physicalDevices is keyed by the logical device id. One HostStatus is
                    // created per logical device and is shared by both list views.
                    m_physicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId, new HostStatus(this.m_lvCollapsed, this.m_lvAllComponents, this.m_supportedComponents, m_useAdvancedMode));
                }

                //Update its components
                m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].SetComponents(e);

                //Add the physical device to the dictionary of PhysicalDevice IDs and their associated Logical Device ID
                foreach (ulong physicalDeviceId in e.DiscoveredDevice.PhysicalDevices.Keys)
                {
                    if (m_logicalDeviceIds.ContainsKey(physicalDeviceId))
                    {
                        //Update the Logical Device ID if the physical display has moved to a new Logical Device
                        //This is critical to maintain user selections
                        if (m_logicalDeviceIds[physicalDeviceId] != e.DiscoveredDevice.LogicalDeviceId)
                        {
                            m_logicalDeviceIds[physicalDeviceId] = e.DiscoveredDevice.LogicalDeviceId;
                        }
                    }
                    else
                    {
                        m_logicalDeviceIds.Add(physicalDeviceId, e.DiscoveredDevice.LogicalDeviceId);
                    }
                }

                //Anytime the logical device is in a partial state, make sure it is not selectable
                if (e.DiscoveredDevice.IsPartiallyDiscovered == true)
                {
                    if (m_partiallyDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == false)
                    {
                        m_partiallyDiscoveredLogicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId);
                    }
                }
                else if (m_partiallyDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == true)
                {
                    m_partiallyDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
                }

                //Anytime the logical device has one or more invalid connections, make sure it is not selectable
                foreach (PhysicalDevice physicalDevice in e.DiscoveredDevice.PhysicalDevices.Values)
                {

                    if ((FirmwareUploadConnectionStatus.ConnectionFailed == physicalDevice.DeviceConnectionStatus ||
                         FirmwareUploadConnectionStatus.FirmwareNotSupported == physicalDevice.DeviceConnectionStatus))
                    {
                        if (m_failedDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == false)
                        {
                            m_failedDiscoveredLogicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId);
                        }
                        break;
                    }
                    else if (m_failedDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == true)
                    {
                        m_failedDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
                    }
                }
            }

            //Resort the contents so no sorting selections are lost
            if (this.m_lvAllComponents.SortColumn != -1 && this.m_lvAllComponents.Order != SortOrder.None)
            {
                this.m_lvAllComponents.EXSort();
                this.m_lvCollapsed.EXSort();
                this.UpdateListviewSelections();
                this.InvalidateAllListViews();
                this.Invalidate();
            }
        }

        /// <summary>
        /// Remove a device from the control
        /// </summary>
        /// <param name="e">The event has a reference to the device that needs to be removed</param>
        public void RemoveDevice(LogicalDeviceDiscoveryEventArgs e)
        {
            if (null != e)
            {
                // Every trace of the removed device is dropped: the physical mappings, both
                // selection lists, and the partial and failed lists.
                foreach (ulong physicalDeviceId in e.DiscoveredDevice.PhysicalDevices.Keys)
                {
                    if (m_logicalDeviceIds.ContainsKey(physicalDeviceId))
                    {
                        m_logicalDeviceIds.Remove(physicalDeviceId); 
                    }

                    if (m_selectedPhysicalDevices.Contains(physicalDeviceId))
                    {
                        m_selectedPhysicalDevices.Remove(physicalDeviceId);
                    }
                }

                if (m_selectedLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == true)
                {
                    m_selectedLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId); 
                }

                if (m_partiallyDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == true)
                {
                    m_partiallyDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
                }

                if (m_failedDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId) == true)
                {
                    m_failedDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
                }

                //Remove the device and its items from the control
                if (m_physicalDevices.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
                {
                    // The HostStatus is still needed to reach its list item and components, so it
                    // is removed from the dictionary last, after cleanup and Dispose.
                    m_lvCollapsed.RemoveItem(m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].ListItem);
                    m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].RemoveAllComponents();
                    m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].Dispose();
                    m_physicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
                }

                // Selections are reapplied because removing rows shifts the indices of the
                // remaining items.
                this.UpdateListviewSelections();
            }
        }

        /// <summary>
        /// Select all Devices in the control
        /// </summary>
        public void SelectAll()
        {
            (this.m_lvAllComponents.Visible ? this.m_lvAllComponents : this.m_lvCollapsed).SelectAll();
        }

        /// <summary>
        /// Unselect all Devices in the control
        /// </summary>
        public void UnselectAll()
        {
            // Both views are cleared, and the stored lists are then rebuilt from the now empty
            // views, leaving both lists empty.
            UnselectAll(this.m_lvAllComponents);
            UnselectAll(this.m_lvCollapsed);
            this.UpdateSelectedDeviceLists();
        }

        /// <summary>
        /// Set a given column's width
        /// </summary>
        /// <param name="index">The desired column index</param>
        /// <param name="width">The desired column width</param>
        public void SetColumnWidth(Int32 index, Int32 width)
        {
            // Width-changed handlers are detached so that this programmatic resize does not raise
            // ColumnSizeChanged back to the caller.
            this.m_lvAllComponents.ColumnWidthChanged -= OnColumnWidthChanged;
            this.m_lvCollapsed.ColumnWidthChanged -= OnColumnWidthChanged;
            this.m_lvAllComponents.Columns[index].Width = width;
            if (Constants.LVComponentIndex != index)
            {
                this.m_lvCollapsed.Columns[index].Width = width;
            }
            this.m_lvAllComponents.ColumnWidthChanged += OnColumnWidthChanged;
            this.m_lvCollapsed.ColumnWidthChanged += OnColumnWidthChanged;
        }

        /// <summary>
        /// Override with column visiblilty settings
        /// </summary>
        /// <param name="columnsVisible">Flags indicating which column's should be visible</param>
        /// <param name="columnWidths">Desired widths for the columns</param>
        public void SetColumnsVisible(Boolean[] columnsVisible, Int32[] columnWidths)
        {
            if (columnsVisible == null)
            {
                throw new ArgumentNullException("columnsVisible");
            }
            if (columnWidths == null)
            {
                throw new ArgumentNullException("columnWidths");
            }

            this.m_lvAllComponents.ColumnWidthChanged -= OnColumnWidthChanged;
            this.m_lvCollapsed.ColumnWidthChanged -= OnColumnWidthChanged;

            for (Int32 i = 0; i < columnsVisible.Length; i++)
            {
                // Only columns whose visibility flag changed are resized; columns that keep their
                // state keep their current width.
                if (this.m_colsVisible[i] != columnsVisible[i])
                {
                    if (columnsVisible[i])
                    {
                        // A zero width in the supplied array means no saved width, so a newly
                        // shown column gets a width of 100.
                        if (columnWidths[i] == 0) //column doesn't have a set width, set it to 100
                        {
                            this.m_lvAllComponents.Columns[i].Width = 100;
                            if (i != Constants.LVComponentIndex)
                            {
                                this.m_lvCollapsed.Columns[i].Width = 100;
                            }
                        }
                        else
                        {
                            this.m_lvAllComponents.Columns[i].Width = columnWidths[i];
                            if (i != Constants.LVComponentIndex)
                            {
                                this.m_lvCollapsed.Columns[i].Width = columnWidths[i];
                            }
                        }
                    }
					else
                    {
                        this.m_lvAllComponents.Columns[i].Width = 0;
                        this.m_lvCollapsed.Columns[i].Width = 0;
                    }
                }
            }
            // The caller's array is stored and used by the width handlers from then on.
            this.m_colsVisible = columnsVisible;

            this.m_lvAllComponents.ColumnWidthChanged += OnColumnWidthChanged;
            this.m_lvCollapsed.ColumnWidthChanged += OnColumnWidthChanged;
        }

        /// <summary>
        /// Assign an upload status to a component of a given device
        /// </summary>
        /// <param name="e">The event has a reference to the component to update with upload progress.</param>
        /// <returns>Indicates if the status was successfully assigned</returns>
        public Boolean OnUploadComponentStatus(GUIComponentStatusEventArgs e)
        {
            Boolean rc = false;

            if (e != null)
            {
                foreach (ulong macAddress in e.Status.Keys)
                {
                    // Status keys are physical ids. Ids without a logical mapping, or whose
                    // logical device has been removed, are ignored.
                    if (this.m_logicalDeviceIds.ContainsKey(macAddress))
                    {
                        UInt64 logicalDeviceId = this.m_logicalDeviceIds[macAddress];
                        if (m_physicalDevices.ContainsKey(logicalDeviceId))
                        {
                            foreach (OmneoComponent type in e.Status[macAddress].Keys)
                            {
                                m_physicalDevices[logicalDeviceId].SetComponentStatus(macAddress, type, e.Status[macAddress][type]);
                                rc = true;
                            }
                        }
                    }
                }
            }

            return rc;
        }

        /// <summary>
        /// Assign an upload progress status to a component of a given device
        /// </summary>
        /// <param name="e">The event has a reference to the component to progress with upload progress.</param>
        public void OnUploadComponentProgress(GUIComponentProgressEventArgs e)
        {
            if (e != null)
            {
                //Update the upload progress indicator
                foreach (ulong physicalDeviceId in e.Progress.Keys)
                {
                    // Progress keys are physical ids, routed to the owning logical device in the
                    // same way as status.
                    if (this.m_logicalDeviceIds.ContainsKey(physicalDeviceId))
                    {
                        UInt64 logicalDeviceId = this.m_logicalDeviceIds[physicalDeviceId];
                        if (m_physicalDevices.ContainsKey(logicalDeviceId))
                        {
                            foreach (OmneoComponent type in e.Progress[physicalDeviceId].Keys)
                            {
                                m_physicalDevices[logicalDeviceId].SetComponentProgress(physicalDeviceId, type, e.Progress[physicalDeviceId][type]);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Assign an upload status to a specified device
        /// </summary>
        /// <param name="e">The event has a reference to the device status to update.</param>
        /// <returns>Indicates if the status is successfully assigned</returns>
        public Boolean OnLogicalDeviceStatus(GUILogicalDeviceStatusEventArgs e)
        {
            Boolean rc = false;

            if (e != null)
            {
                foreach (ulong macAddress in e.Status.Keys)
                {
                    // Here the keys are logical device ids, matching the keys of
                    // m_physicalDevices. Unknown ids are ignored.
                    if (m_physicalDevices.ContainsKey(macAddress))
                    {
                        m_physicalDevices[macAddress].Status = e.Status[macAddress];
                        rc = true;
                    }
                }
            }

            return rc;
        }

        /// <summary>
        /// Assign an connection status to a specified device
        /// </summary>
        /// <param name="e">The event has a reference to the device status to update.</param>
        /// <returns>Indicates if the status is successfully assigned</returns>
        public Boolean OnLogicalConnectionStatus(GUILogicalDeviceConnectionStatusEventArgs e)
        {
            Boolean rc = false;

            if (e != null)
            {
                foreach (ulong macAddress in e.Status.Keys)
                {
                    // Keys are logical device ids; unknown ids are ignored.
                    if (m_physicalDevices.ContainsKey(macAddress))
                    {
                        m_physicalDevices[macAddress].DeviceConnectionStatus = e.Status[macAddress];
                    }
                }
            }

            return rc;
        }

        /// <summary>
        /// Assign an upload progress status to a specified device
        /// </summary>
        /// <param name="e">The event has a reference to the device to update with upload progress.</param>
        public void OnLogicalDeviceProgress(GUILogicalDeviceProgressEventArgs e)
        {
            if (e != null)
            {
                foreach (ulong macAddress in e.Progress.Keys)
                {
                    // Keys are logical device ids; unknown ids are ignored.
                    if (m_physicalDevices.ContainsKey(macAddress))
                    {
                        m_physicalDevices[macAddress].Progress = e.Progress[macAddress];
                    }
                }
            }
        }

        /// <summary>
        /// Find out if all uploads to a specified device are concluded
        /// </summary>
        /// <param name="macAddress">The specified device's MAC address</param>
        /// <returns>Indicates if all uploads are concluded for the specified device</returns>
        public Boolean IsUpdateFinished(UInt64 macAddress)
        {
            Boolean isUpdateFinished = true;

            // Done and Error both count as finished. An id that is not in the dictionary throws
            // KeyNotFoundException from the indexer.
            if ((m_physicalDevices[macAddress].Status != FirmwareUploadStatus.Done) &&
                (m_physicalDevices[macAddress].Status != FirmwareUploadStatus.Error))
            {
                isUpdateFinished = false;
            }

            return isUpdateFinished;
        }

        /// <summary>
        /// Change which column to use for sorting
        /// If the same column is selected, the order is flipped
        /// </summary>
        /// <param name="column">Get the new column to use for sorting</param>
        /// <param name="order">Get the sorting order; ascending or descending</param>
        public void ChangeColumnSorting(int column, SortOrder order)
        {
            // Both views always get the same sort column and order, so switching display modes
            // keeps the ordering.
            this.m_lvAllComponents.SortColumn = column;
            this.m_lvAllComponents.Order = order;
            this.m_lvAllComponents.EXSort();

            this.m_lvCollapsed.SortColumn = column;
            this.m_lvCollapsed.Order = order;
            this.m_lvCollapsed.EXSort();

            // Sorting moves items to new indices, so selections are restored by id afterwards.
            this.UpdateListviewSelections();
            this.InvalidateAllListViews();
            this.Invalidate();
        }

        /// <summary>
        /// Repaint only the visible parts of the display.
        /// </summary>
        public void InvalidateAllListViews()
        {
            // The all-components view is repainted only while it is shown, but the collapsed view
            // is always repainted.
            if (this.m_showAllComponents)
            {
                this.m_lvAllComponents.Invalidate();
            }
            this.m_lvCollapsed.Invalidate();
        }

        #endregion

        #region UI events

        private void OnColumnWidthChanged(object sender, ColumnWidthChangedEventArgs e)
        {
            var lv = sender as ListView;

            if (this.m_colsVisible[e.ColumnIndex])
            {
                //Update the column widths
                if (this.ColumnSizeChanged != null && lv.Columns[e.ColumnIndex].Width != 0)
                {
                    this.ColumnSizeChanged(this, new FirmwareColumnSizeChangedEventArgs(e.ColumnIndex, lv.Columns[e.ColumnIndex].Width));
                }
            }
            else
            {
                // A hidden column that was given a width is snapped back to zero. The handler is
                // detached around the assignment so the reset does not re-enter this method.
                lv.ColumnWidthChanged -= OnColumnWidthChanged;
                lv.Columns[e.ColumnIndex].Width = 0;
                lv.ColumnWidthChanged += OnColumnWidthChanged;
            }
        }
        private void OnColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e)
        {
            // Dragging a hidden column's divider is cancelled, so it stays at zero width.
            if (this.m_colsVisible[e.ColumnIndex] == false)
            {
                e.NewWidth = 0;
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Used to keep track of selected indexes when they change.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnDevicesListViewIndexChanged(object sender, EventArgs e)
        {
            var lv = sender as ListView;
            var selectedItems = new List<ListViewItem>();

            // Check the list of selected itmes for invalid device selections.
            foreach (int index in lv.SelectedIndices)
            {
                var selectedItem = lv.Items[index];
                // Rows in the unsupported colour cannot stay selected. They are collected first
                // and deselected after the loop so that SelectedIndices is not changed while it is
                // being enumerated.
                if (selectedItem.ForeColor == Constants.UnsupportedColor)
                {
                    selectedItems.Add(selectedItem);
                }
            }

            foreach (var item in selectedItems)
            {
                item.Selected = false;
            }

            // The stored id lists are rebuilt from both views after the invalid rows are dropped,
            // so listeners of SelectedIndexChanged see the final selection.
            this.UpdateSelectedDeviceLists();

            if (this.SelectedIndexChanged != null)
            {
                this.SelectedIndexChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Used to keep track of selected indexes when they change. This is only used for virtual items and it is necessary 
        /// to only check the items that have been changed, so it keeps from not scanning the entire array.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnDevicesListViewVirtualItemsSelectionRangeChanged(object sender, ListViewVirtualItemsSelectionRangeChangedEventArgs e)
        {
            // Only newly selected ranges are checked; deselection ranges do not update the stored
            // lists here.
            if (e.IsSelected)
            {
                var lv = sender as ListView;
                var selectedItems = new List<ListViewItem>();

                // Check the list of selected itmes for invalid device selections.
                for (var i = e.StartIndex; i <= e.EndIndex; i++)
                {
                    var selectedItem = lv.Items[i];
                    if (selectedItem.ForeColor == Constants.UnsupportedColor)
                    {
                        selectedItems.Add(selectedItem);
                    }
                }

                foreach (var item in selectedItems)
                {
                    item.Selected = false;
                }

                this.UpdateSelectedDeviceLists();

                if (this.SelectedIndexChanged != null)
                {
                    this.SelectedIndexChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// User clicked on a column; sort it differently
        /// </summary>
        /// <param name="sender">The list view in question</param>
        /// <param name="e">Event args</param>
        private void OnLvColumnHeaderClick(object sender, ColumnClickEventArgs e)
        {
            // The visible view's current sort column and order are applied to both views, and the
            // same values are reported to ColumnHeaderClicked.
            EXListView lv = this.m_showAllComponents ? this.m_lvAllComponents : this.m_lvCollapsed;
            this.ChangeColumnSorting(lv.SortColumn, lv.Order);

            if (this.ColumnHeaderClicked != null)
            {
                this.ColumnHeaderClicked(this, new FirmwareColumnClickEventArgs(lv.SortColumn, lv.Order));
            }
        }
        #endregion

        #region Helper Methods
        /// <summary>
        /// Change the selected items and preserve any previous selections in the list view to contain the selected devices
        /// </summary>
        private void UpdateListviewSelections()
        {
            // Temp remove the selection handlers while and select everything that was already selected.
            this.m_lvAllComponents.SelectedIndexChanged -= this.OnDevicesListViewIndexChanged;
            this.m_lvAllComponents.VirtualItemsSelectionRangeChanged -= this.OnDevicesListViewVirtualItemsSelectionRangeChanged;

            this.m_lvCollapsed.SelectedIndexChanged -= this.OnDevicesListViewIndexChanged;
            this.m_lvCollapsed.VirtualItemsSelectionRangeChanged -= this.OnDevicesListViewVirtualItemsSelectionRangeChanged;

            // Both views are cleared first, because sorting and removal change item indices.
            // Selections are then reapplied by id from each item's Tag and not by position.
            UnselectAll(this.m_lvAllComponents);
            UnselectAll(this.m_lvCollapsed);

            // Update the Logical Device view
            for (int i = 0; i < this.m_lvCollapsed.Items.Count; i++)
            {
                // Collapsed rows carry a logical device id in Tag, while all-components rows carry
                // a physical device id. The two loops therefore check different lists.
                ListViewItem item = this.m_lvCollapsed.Items[i];
                if (this.m_selectedLogicalDevices.Contains((UInt64)item.Tag))
                {
                    item.Selected = true;
                }
            }

            //Update the All Components view
            for (int i = 0; i < this.m_lvAllComponents.Items.Count; i++)
            {
                ListViewItem item = this.m_lvAllComponents.Items[i];
                // Items drawn in the unsupported colour are never reselected, even if their id is
                // still in the stored list.
                if (this.m_selectedPhysicalDevices.Contains((UInt64)item.Tag) && item.ForeColor != Constants.UnsupportedColor)
                {
                    item.Selected = true;
                }
            }

            // Add back the selection handlers
            this.m_lvAllComponents.SelectedIndexChanged += this.OnDevicesListViewIndexChanged;
            this.m_lvAllComponents.VirtualItemsSelectionRangeChanged += this.OnDevicesListViewVirtualItemsSelectionRangeChanged;

            this.m_lvCollapsed.SelectedIndexChanged += this.OnDevicesListViewIndexChanged;
            this.m_lvCollapsed.VirtualItemsSelectionRangeChanged += this.OnDevicesListViewVirtualItemsSelectionRangeChanged;
        }

        /// <summary>
        /// Update the selected device lists based on the selections in both list views
        /// </summary>
        private void UpdateSelectedDeviceLists()
        {
            this.m_selectedLogicalDevices.Clear();
            // Duplicate ids are skipped because several rows can carry the same Tag.
            foreach (Int32 index in this.m_lvCollapsed.SelectedIndices)
            {
                UInt64 logicalDeviceId = (UInt64)this.m_lvCollapsed.Items[index].Tag;
                if (this.m_selectedLogicalDevices.Contains(logicalDeviceId) == false)
                {
                    this.m_selectedLogicalDevices.Add(logicalDeviceId);
                }
            }

            this.m_selectedPhysicalDevices.Clear();
            foreach (Int32 index in this.m_lvAllComponents.SelectedIndices)
            {
                UInt64 physicalDeviceId = (UInt64)this.m_lvAllComponents.Items[index].Tag;
                if (this.m_selectedPhysicalDevices.Contains(physicalDeviceId) == false)
                {
                    this.m_selectedPhysicalDevices.Add(physicalDeviceId);
                }
            }
        }

        /// <summary>
        /// Clear the Selected Indices within the given list view.
        /// </summary>
        /// <param name="lv"></param>
        private static void UnselectAll(ListView lv)
        {
            // In virtual mode, clearing SelectedIndices raises the selection events, unless the
            // handlers are detached, as in UpdateListviewSelections.
            lv.SelectedIndices.Clear();
        }

        #endregion
    }
}
