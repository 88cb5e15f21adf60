using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.ObjectModel;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Controls
{
    public class DeviceUploadControl : UserControl
    {
        /// <summary>
        /// Is fired when the user changes the width of a column of the listview.
        /// </summary>
        public event EventHandler<FirmwareColumnSizeChangedEventArgs> ColumnSizeChanged;

        /// <summary>
        /// Is fired when the user clicks onto a column header.
        /// </summary>
        public event EventHandler<ColumnClickEventArgs> ColumnHeaderClicked;

        /// <summary>
        /// Is fired when the user changes the selection of the devices list.
        /// </summary>
        public event EventHandler SelectedIndexChanged;

        /// <summary>
        /// Returns the number of physically connected hosts that are added to this control.
        /// </summary>
        public int Devices
        {
            get
            {
                return m_physicalDevices.Count;
            }
        }

        /// <summary>
        /// Gets the supported components that are allowed to be selected in the ui.
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> SupportedComponents
        {
            get { return m_supportedComponents; }
        }

        /// <summary>
        /// Returns true if any of the devices are selected.
        /// </summary>
        public bool ItemsSelected
        {
            get
            {
                List<ulong> selectedDevices = m_bShowAllComponents ? m_selectedPhysicalDevices : m_selectedLogicalDevices;
                return selectedDevices.Count > 0;
            }
        }

        /// <summary>
        /// Returns true if an item is selected and can be uploaded , e.g. if it has not failed during discovery.
        /// </summary>
        public bool AreSelectedItemsUploadable
        {
            get
            {
                bool bOk = true;
                // In collapsed mode the selection is uploadable only if it is not empty and
                // contains no partially discovered or failed logical device. In expanded mode only
                // a non-empty physical selection is required.
                if (!m_bShowAllComponents)
                {
                    bOk = (m_selectedLogicalDevices.Count > 0);
                    if (bOk)
                    {
                        foreach (ulong logicaldeviceId in m_partiallyDiscoveredLogicalDevices)
                        {
                            if (m_selectedLogicalDevices.Contains(logicaldeviceId))
                            {
                                bOk = false;
                                break;
                            }
                        }
                    }

                    if (bOk)
                    {
                        // make sure that no failed discovered device is part of the selection...
                        foreach (ulong logicaldeviceId in m_failedDiscoveredLogicalDevices)
                        {
                            if (m_selectedLogicalDevices.Contains(logicaldeviceId))
                            {
                                bOk = false;
                                break;
                            }
                        }
                    }
                }
                else
                {
                    bOk = (m_selectedPhysicalDevices.Count > 0);
                }
                return bOk;
            }
        }

        /// <summary>
        /// Checks if the listview items need to refreshed, e.g. if one of the boolean
        /// member variables in the devicestatus class has changed compared to the last
        /// listview refresh.
        /// </summary>
        public bool RefreshRequired
        {
            get
            {
                bool bRefreshRequired = m_lvCollapsed.RefreshRequired;
                // The expanded view is checked only in advanced mode, which is the only mode in
                // which its events are wired.
                if(!bRefreshRequired && m_bAdvancedMode)
                    bRefreshRequired = m_lvAllComponents.RefreshRequired;

                return bRefreshRequired;
            }
        }

        /// <summary>
        /// Gets a list of the selected devices.
        /// </summary>
        public ReadOnlyCollection<ulong> SelectedDevices
        {
            get
            {
                List<ulong> selectedDevices = new List<ulong>();
                // In expanded mode the selected physical ids are turned into their logical ids and
                // duplicates are dropped. For example, physical devices 5 and 6 that both map to
                // logical 2 give [2]. A physical id that has no mapping is skipped without error.
                if (m_bShowAllComponents)
                {
                    foreach (ulong i in m_selectedPhysicalDevices)
                    {
                        if (m_logicalDeviceIds.ContainsKey(i))
                        {
                            ulong logicalDeviceID = m_logicalDeviceIds[i];
                            if (!selectedDevices.Contains(logicalDeviceID))
                            {
                                selectedDevices.Add(logicalDeviceID);
                            }
                        }
                    }
                }
                else
                {
                    foreach(ulong i in m_selectedLogicalDevices)
                    {
                        if(!selectedDevices.Contains(i))
                        {
                            selectedDevices.Add(i);
                        }
                    }
                }
                return new ReadOnlyCollection<ulong>(selectedDevices);
            }
        }

        /// <summary>
        /// Gets/sets whether the control shows the expanded version of the listview that displays
        /// all supported component versions for each device.
        /// </summary>
        public bool ShowAllComponents
        {
            get
            {
                return m_bShowAllComponents;
            }
            set
            {
                // The flag is stored before the selections are restored, because the properties
                // that read the selection lists select them through it.
                m_bShowAllComponents = value;

                m_lvAllComponents.Visible = m_bShowAllComponents;
                m_lvCollapsed.Visible = !m_bShowAllComponents;

                // Switching views reapplies the stored selections, because each view keeps its own
                // selected indices.
                UpdateListviewSelections();
            }
        }

        /// <summary>
        /// Gets whether the control is currently performing an upload.
        /// </summary>
        public bool Uploading
        {
            get
            {
                bool bUploading = false;
                foreach (HostStatus item in m_physicalDevices.Values)
                {
                    // Prepared counts as uploading, so a device that is queued but has not started
                    // yet still marks the control as busy.
                    if (item.Status == FirmwareUploadStatus.Uploading || item.Status == FirmwareUploadStatus.Prepared)
                    {
                        bUploading = true;
                        break;
                    }
                }
                return bUploading;
            }
        }

        /// <summary>
        /// Stores the host status for each device index in the library.
        /// </summary>
        private Dictionary<ulong, HostStatus> m_physicalDevices = new Dictionary<ulong, HostStatus>();

        /// <summary>
        /// Maps the physical device to its logical device
        /// </summary>
        private Dictionary<ulong, ulong> m_logicalDeviceIds = new Dictionary<ulong, ulong>();

        /// <summary>
        /// Standard constructor.
        /// </summary>
        public DeviceUploadControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// This constructor is used to create the control with the specified data.
        /// 
        /// NOTE: The column widths are passed in as parameter since the use of
        /// the ListViewItem arrays and the Columns.Add method result in an invalid
        /// control bounds which are displayed when accesing the Width of the
        /// columns.
        /// </summary>
        /// <param name="supportedComponents">The components that is allowed to be selected for upload.</param>
        /// <param name="colWidths">Array of ints with the width of each listview column.</param>
        /// <param name="showAllComponents">Determines whether the expanded version of the device listview shall be shown.</param>
        /// <param name="bAdvancedMode">Determines if the proxy/bridge components capability is shown</param>
        public DeviceUploadControl(ReadOnlyCollection<OmneoComponent> supportedComponents, int[] colWidths, bool[] colsVisible, bool showAllComponents, bool bAdvancedMode)
        {
            InitializeComponent();

            m_supportedComponents = supportedComponents;
            m_colsVisible = colsVisible;

            m_bShowAllComponents = showAllComponents;
            m_bAdvancedMode = bAdvancedMode;

            // colsVisible must be at least as long as colWidths, and neither may be longer than
            // the twelve columns of each view. Hidden columns get width 0, which the width
            // handlers below treat as the marker for hidden.
            for (int i = 0; i < colWidths.Length; ++i)
            {
                if (colsVisible[i])
                {
                    m_lvAllComponents.Columns[i].Width = colWidths[i];
                    if (ComponentColumnIndex != i)
                    {
                        m_lvCollapsed.Columns[i].Width = colWidths[i];
                    }
                    else
                    {
                       m_lvCollapsed.Columns[i].Width = 0;
                    }
                }
                else
                {
                    
                    m_lvAllComponents.Columns[i].Width = 0;
                    m_lvCollapsed.Columns[i].Width = 0;
                }
            }

            // we're subscribing to all events as the control only can be toggled between the listview modes and all are valid for each mode.
            if (m_bAdvancedMode)
            {
                m_lvAllComponents.SelectedIndexChanged += OnDevicesListViewIndexChanged;
                m_lvAllComponents.VirtualItemsSelectionRangeChanged += OnDevicesListViewVirtualItemsSelectionRangeChanged;
                m_lvAllComponents.ColumnWidthChanged += OnColumnWidthChanged;
                m_lvAllComponents.ColumnWidthChanging += OnColumnWidthChanging;
            }

            m_lvCollapsed.SelectedIndexChanged += OnDevicesListViewIndexChanged;
            m_lvCollapsed.VirtualItemsSelectionRangeChanged += OnDevicesListViewVirtualItemsSelectionRangeChanged;
            m_lvCollapsed.ColumnWidthChanged += OnColumnWidthChanged;
            m_lvCollapsed.ColumnWidthChanging += OnColumnWidthChanging;

            m_lvCollapsed.Visible = !m_bShowAllComponents;
            m_lvAllComponents.Visible = m_bShowAllComponents;

            // These lists are created only in this constructor. After the parameterless
            // constructor they stay null, and the selection members would throw.
            m_selectedPhysicalDevices = new List<ulong>();
            m_selectedLogicalDevices = new List<ulong>();
            m_partiallyDiscoveredLogicalDevices = new List<ulong>();
            m_failedDiscoveredLogicalDevices    = new List<ulong>();
        }

        /// <summary>
        /// Changes the supported components to the stored content.
        /// </summary>
        /// <param name="supportedComponents">An array of Omneo.Componenten with the supported components.</param>
        public void ChangeSupportedComponents(ReadOnlyCollection<OmneoComponent> supportedComponents)
        {
            m_supportedComponents = supportedComponents;
            // Every known host is given the new set, so rows that already exist follow the change.
            foreach (HostStatus status in m_physicalDevices.Values)
            {
                status.ChangeSupportedComponents(m_supportedComponents);
            }
        }

        /// <summary>
        /// Sets the device status for the specified device.
        /// </summary>
        /// <param name="e">The LogicalDeviceDiscoveryEventArgs containing all device status information.</param>
        public void SetDevice(LogicalDeviceDiscoveryEventArgs e)
        {
            // The dictionary is keyed by the logical device id even though its name says physical,
            // so one HostStatus exists per logical device and a repeated discovery for the same id
            // reuses it rather than adding a second entry.
            if (!m_physicalDevices.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
            {   
                // NOTE: we're passing a ref to the passed list view. For the HostStatus control itself this does not make
                // a huge difference.
                m_physicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId, new HostStatus(m_lvCollapsed, m_lvAllComponents, m_supportedComponents, m_bAdvancedMode));
            }

            m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].SetComponents(e);

            // Every physical device of the logical device is mapped to it here. A physical id that
            // already maps to a different logical id is overwritten, so the most recent discovery
            // decides which logical device receives that physical device's progress and status
            // events.
            foreach (ulong phyDeviceId in e.DiscoveredDevice.PhysicalDevices.Keys)
            {
                if (m_logicalDeviceIds.ContainsKey(phyDeviceId))
                {
                    if (m_logicalDeviceIds[phyDeviceId] != e.DiscoveredDevice.LogicalDeviceId)
                    {
                        // update the device id after a disconnect/reconnect.
                        m_logicalDeviceIds[phyDeviceId] = e.DiscoveredDevice.LogicalDeviceId;
                    }
                }
                else
                {
                    m_logicalDeviceIds.Add(phyDeviceId, e.DiscoveredDevice.LogicalDeviceId);
                }
            }

            // A logical device that is partially discovered is listed once. Once a later discovery
            // reports it as complete it is dropped from the list again, and
            // AreSelectedItemsUploadable then stops rejecting it.
            if (e.DiscoveredDevice.IsPartiallyDiscovered)
            {
                if (!m_partiallyDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
                {
                    m_partiallyDiscoveredLogicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId);
                }
            }
            else if (m_partiallyDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
            {
                m_partiallyDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
            }

            // The loop stops at the first physical device that is unsupported or only partly
            // supported, so one such device marks the whole logical device as failed. The removal
            // in the else branch runs only while every device checked so far is supported.
            foreach(var phyDevice in e.DiscoveredDevice.PhysicalDevices.Values)
            {
                if (FirmwareUploadConnectionStatus.Unsupported == phyDevice.DeviceConnectionStatus || FirmwareUploadConnectionStatus.PartialSupport == phyDevice.DeviceConnectionStatus)
                {
                    if (!m_failedDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
                    {
                        m_failedDiscoveredLogicalDevices.Add(e.DiscoveredDevice.LogicalDeviceId);
                    }
                    break;
                }
                else
                {
                    // else-branch reached if this is the last physical device that supports fw upload...
                    if (m_failedDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
                    {
                        m_failedDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
                    }
                }                
            }
        }

        /// <summary>
        /// Removes the specified device.
        /// </summary>
        /// <param name="e">The LogicalDeviceDiscoveryEventArgs containing 
        /// all information about the device to remove.</param>
        public void RemoveDevice(LogicalDeviceDiscoveryEventArgs e)
        {
            // remove the tracking of two-lv-item mode a device-to-item-index maps
            foreach (ulong physDeviceID in e.DiscoveredDevice.PhysicalDevices.Keys)
            {
                if (m_logicalDeviceIds.ContainsKey(physDeviceID))
                {
                    m_logicalDeviceIds.Remove(physDeviceID);
                }

                if (m_selectedPhysicalDevices.Contains(physDeviceID))
                {
                    m_selectedPhysicalDevices.Remove(physDeviceID);
                }
            }

            // collapsed-mode device-to-item-index map
            if (m_selectedLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
            {
                m_selectedLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
            }

            // remove from the logical partially discovered map.
            if (m_partiallyDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
            {
                m_partiallyDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
            }

            if (m_failedDiscoveredLogicalDevices.Contains(e.DiscoveredDevice.LogicalDeviceId))
            {
                m_failedDiscoveredLogicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
            }

            // finally remove the device from the ui control...
            if (m_physicalDevices.ContainsKey(e.DiscoveredDevice.LogicalDeviceId))
            {
                // The item is removed from the collapsed view, and the host status then clears its
                // component rows and is disposed before the entry is dropped. The selections are
                // rebuilt last, so indices that have been removed are not selected again.
                m_lvCollapsed.RemoveItem(m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].ListItem);

                m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].RemoveAllComponents();

                m_physicalDevices[e.DiscoveredDevice.LogicalDeviceId].Dispose();

                m_physicalDevices.Remove(e.DiscoveredDevice.LogicalDeviceId);
            }

            UpdateListviewSelections();

        }

        /// <summary>
        /// Selects all items.
        /// </summary>
        public void SelectAll()
        {
            // Only the visible view is selected. Its selection events then update the stored
            // lists.
            EXListView lv = m_lvAllComponents.Visible ? m_lvAllComponents : m_lvCollapsed;
            lv.SelectAll();
        }

        /// <summary>
        /// Unselects all items in both listviews.
        /// </summary>
        public void UnselectAll()
        {
            UnselectAll(m_lvAllComponents);
            UnselectAll(m_lvCollapsed);

            // Clearing SelectedIndices may not raise the selection events for virtual items, so
            // the stored lists are refreshed explicitly.
            UpdateSelectedDeviceLists();
        }

        /// <summary>
        /// Sets the width of the specified column of both listviews.
        /// </summary>
        /// <param name="index">The index of the column.</param>
        /// <param name="width">The new width of the column.</param>
        public void SetColumnWidth(int index, int width)
        {
            // unregister the width changed event since the triggering would signalize a user change which is not given since the param column width is set...
            m_lvAllComponents.ColumnWidthChanged -= OnColumnWidthChanged;
            m_lvCollapsed.ColumnWidthChanged -= OnColumnWidthChanged;

            m_lvAllComponents.Columns[index].Width = width;
            // The component column always stays at width 0 in the collapsed view and is never
            // resized there.
            if (ComponentColumnIndex != index)
            {
               m_lvCollapsed.Columns[index].Width = width;
            }

            m_lvAllComponents.ColumnWidthChanged += OnColumnWidthChanged;
            m_lvCollapsed.ColumnWidthChanged += OnColumnWidthChanged;
        }

        /// <summary>
        /// Sets the given columns visible or invisible.
        /// </summary>
        /// <param name="columnsVisible">A bool array with the columns to show or hide.</param>
        /// <param name="columnWidths">If set, gives the column widths to display.</param>
        public void SetColumnsVisible(bool[] columnsVisible, int[] columnWidths)
        {
            // unregister the width changed event since the triggering would signalize a user change which is not given since the param column width is set...
            m_lvAllComponents.ColumnWidthChanged -= OnColumnWidthChanged;
            m_lvCollapsed.ColumnWidthChanged -= OnColumnWidthChanged;

            for(int i = 0; i < columnsVisible.Length; ++i)
            {
                // Only columns whose visibility actually changes are touched. Widths of columns
                // that stay visible are left as they are, even if columnWidths gives new values.
                // Both arrays must be at least as long as columnsVisible.
                if(m_colsVisible[i] != columnsVisible[i])
                {
                    if(columnsVisible[i])
                    {
                        // show the column
                        if (columnWidths[i] == 0)
                        {
                            // if the column width is not specified, then default to a width of 100

                            m_lvAllComponents.Columns[i].Width = 100;
                            if (ComponentColumnIndex != i)
                            {
                                m_lvCollapsed.Columns[i].Width = 100;
                            }
                        }
                        else
                        {
                            m_lvAllComponents.Columns[i].Width = columnWidths[i];
                            if (ComponentColumnIndex != i)
                            {
                                m_lvCollapsed.Columns[i].Width = columnWidths[i];
                            }
                        }
                    }
                    else
                    {
                        // hide the column
                        m_lvAllComponents.Columns[i].Width = 0;
                        m_lvCollapsed.Columns[i].Width = 0;
                    }
                }
            }

            m_colsVisible = columnsVisible;

            m_lvAllComponents.ColumnWidthChanged += OnColumnWidthChanged;
            m_lvCollapsed.ColumnWidthChanged += OnColumnWidthChanged;
        }

        /// <summary>
        /// Updates the upload status information of the upload progress.
        /// </summary>
        /// <param name="e">The contravariance EventArgs of the type ComponentStatusEventArgs.</param>
        /// <returns>true if an update packet is needed.</returns>
        public bool OnUploadComponentStatus(GUIComponentStatusEventArgs e)
        {
            bool bUpdateRequired = false;

            foreach (ulong physDeviceId in e.Status.Keys)
            {
                // Physical ids that are not yet mapped to a logical device, or whose logical
                // device has been removed, are ignored.
                if (!m_logicalDeviceIds.ContainsKey(physDeviceId))
                {
                    continue;
                }

                ulong logicalDeviceId = m_logicalDeviceIds[physDeviceId];
                if (m_physicalDevices.ContainsKey(logicalDeviceId))
                {
                    foreach (OmneoComponent comp in e.Status[physDeviceId].Keys)
                    {
                        m_physicalDevices[logicalDeviceId].SetComponentStatus(physDeviceId, comp, e.Status[physDeviceId][comp]);
                    }
                }
            }

            return bUpdateRequired;
        }

        /// <summary>
        /// Updates the upload progress information of the upload progress.
        /// </summary>
        /// <param name="e">The contravariance EventArgs of the type ComponentProgressEventArgs.</param>
        public void OnUploadComponentProgress(GUIComponentProgressEventArgs e)
        {
            foreach (ulong physDeviceId in e.Progress.Keys)
            {
                if (!m_logicalDeviceIds.ContainsKey(physDeviceId))
                {
                    // skip the progress event in the gui if we do not know this device, e.g. before the device is discovered.
                    continue;
                }

                ulong logicalDeviceId = m_logicalDeviceIds[physDeviceId];
                if (m_physicalDevices.ContainsKey(logicalDeviceId))
                {
                    foreach (OmneoComponent comp in e.Progress[physDeviceId].Keys)
                    {
                        m_physicalDevices[logicalDeviceId].SetComponentProgress(physDeviceId, comp, e.Progress[physDeviceId][comp]);
                    }
                }
            }
        }

        /// <summary>
        /// Updates the upload status information of the upload progress.
        /// </summary>
        /// <param name="e">The contravariance EventArgs of the type GUIDeviceStatusEventArgs.</param>
        /// <returns>true if an update packet is needed.</returns>
        public bool OnLogicalDeviceStatus(GUILogicalDeviceStatusEventArgs e)
        {
            bool bUpdateRequired = false;
            foreach (ulong logicalDeviceId in e.Status.Keys)
            {
                if (m_physicalDevices.ContainsKey(logicalDeviceId))
                {
                    m_physicalDevices[logicalDeviceId].Status = e.Status[logicalDeviceId];
                }
            }

            return bUpdateRequired;
        }

        /// <summary>
        /// Updates the connection status of the logical devices.
        /// </summary>
        /// <param name="e">The event args.</param>
        public bool OnLogicalConnectionStatus(GUILogicalDeviceConnectionStatusEventArgs e)
        {
            bool bUpdateRequired = false;
            foreach (ulong logicalDeviceId in e.Status.Keys)
            {
                if (m_physicalDevices.ContainsKey(logicalDeviceId))
                {                   
                    m_physicalDevices[logicalDeviceId].DeviceConnectionStatus = e.Status[logicalDeviceId];
                }
            }

            return bUpdateRequired;
        }

        /// <summary>
        /// Updates the upload progress information of the upload progress.
        /// </summary>
        /// <param name="e">The contravariance EventArgs of the type GUIDeviceProgressEventArgs.</param>
        public void OnLogicalDeviceProgress(GUILogicalDeviceProgressEventArgs e)
        {
            foreach (ulong i in e.Progress.Keys)
            {
                if (m_physicalDevices.ContainsKey(i))
                {
                    m_physicalDevices[i].Progress = e.Progress[i];
                }
            }
        }

        /// <summary>
        /// Checks if the update for the passed mac address is finished.
        /// </summary>
        /// <param name="macAddress">The mac address of the host.</param>
        /// <returns>Returns true if the host is finished with the upload, else false.</returns>
        public bool IsUpdateFinished(ulong macAddress)
        {
            // The id must already be present, because the indexer throws KeyNotFoundException for
            // an unknown id. Only Failed and Succeeded count as finished.
            bool isUpdateFinished = true;

            if (m_physicalDevices[macAddress].Status != FirmwareUploadStatus.Failed 
                && m_physicalDevices[macAddress].Status != FirmwareUploadStatus.Succeeded)
            {
                isUpdateFinished = false;
            }

            return isUpdateFinished;
        }

        /// <summary>
        /// This function is called whenever the user changed a column sorting criteria, e.g. ascending/descending or clicked on a column
        /// header to change the sort column.
        /// </summary>
        public void ChangeColumnSorting()
        {
            // Both views are sorted, so the hidden view is already in order when it is shown.
            // Sorting moves items to new indices, so the selections are then reapplied from the
            // stored ids.
            m_lvAllComponents.EXSort();
            m_lvCollapsed.EXSort();

            UpdateListviewSelections();

            InvalidateAllListViews();
            
            Invalidate();
        }

        public void InvalidateAllListViews()
        {
            // The expanded view is redrawn only while it is shown. The collapsed view is always
            // redrawn.
            if (m_bShowAllComponents)
                m_lvAllComponents.Invalidate();

            m_lvCollapsed.Invalidate();
        }

        /// <summary>
        /// Is called when the user changes a column width.
        /// </summary>
        private void OnColumnWidthChanged(object sender, ColumnWidthChangedEventArgs e)
        {
            ListView lv = sender as ListView;
            
            // A hidden column has width 0. If the view still widens it, the width is forced back
            // to 0 with this handler detached, so the reset does not raise this event again.
            if (m_colsVisible[e.ColumnIndex])
            {
                // just make the ui only send the event if the user actually changed something.
                if (ColumnSizeChanged != null && lv.Columns[e.ColumnIndex].Width != 0) // if the width is now zero, do not send that event since it is converted in OnFirmwareColumnSizeChanged
                    ColumnSizeChanged(this, new FirmwareColumnSizeChangedEventArgs(e.ColumnIndex, lv.Columns[e.ColumnIndex].Width));
            }
            else
            {
                // unregister temporary for this event because the width has already been set before as a indicator for a hidden column.
                lv.ColumnWidthChanged -= OnColumnWidthChanged;
                lv.Columns[e.ColumnIndex].Width = 0;
                lv.ColumnWidthChanged += OnColumnWidthChanged;
            }
        }

        private void OnColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e)
        {
            // changing the width of a hidden column is not allowed.
            if (!m_colsVisible[e.ColumnIndex])
            {
                // The resize is cancelled and the target width pinned to 0, so a hidden column
                // cannot be dragged open.
                e.NewWidth = 0;
                e.Cancel = true;
            }
        }

        /// <summary>
        /// If the user changes the index of the device at the device listview, then send the event out...
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="e">EventArgs or an empty EventArgs.</param>
        private void OnDevicesListViewIndexChanged(object sender, EventArgs e)
        {
            ListView lView = sender as ListView;

            // find all unsupported versions that may be listview subitems of an event that is selected...
            List<ListViewItem> itemList = new List<ListViewItem>();
            // Unsupported items are collected first and unselected afterwards, because clearing
            // Selected while enumerating SelectedIndices would change the collection being
            // enumerated.
            foreach(int i in lView.SelectedIndices)
            {
                ListViewItem item = lView.Items[i];
                if(item.ForeColor ==  Constants.UnsupportedColor)
                {
                    itemList.Add(item);
                }
            }

            // unselect all item that are unsupported in the selection
            foreach (ListViewItem lvi in itemList)
            {
                lvi.Selected = false;
            }

            UpdateSelectedDeviceLists();

            if (SelectedIndexChanged != null)
                SelectedIndexChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// If the user changes the index of the device at the device listview, then send the event out...
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="e">EventArgs or an empty EventArgs.</param>
        private void OnDevicesListViewVirtualItemsSelectionRangeChanged(object sender, ListViewVirtualItemsSelectionRangeChangedEventArgs e)
        {
            // Only selection events are filtered and reported here; a range being deselected
            // raises nothing.
            if (e.IsSelected)
            {
                ListView lView = sender as ListView;

                // find all unsupported versions that may be listview subitems of an event that is selected...
                List<ListViewItem> itemList = new List<ListViewItem>();
                // StartIndex and EndIndex are both included in this scan.
                for (int i = e.StartIndex; i <= e.EndIndex; ++i)
                {
                    ListViewItem item = lView.Items[i];
                    if (item.ForeColor == Constants.UnsupportedColor)
                    {
                        itemList.Add(item);
                    }
                }

                // unselect all item that are unsupported in the selection
                foreach (ListViewItem lvi in itemList)
                {
                    lvi.Selected = false;
                }

                UpdateSelectedDeviceLists();

                if (SelectedIndexChanged != null)
                    SelectedIndexChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets called if the user changes the sort column or the sort oder of the device listview.
        /// </summary>
        /// <param name="sender">The sender may be either m_lvAllComponents or m_lvCollapsed since both call this function.</param>
        /// <param name="e">ColumnClickEventArgs with the information about the clicked column header.</param>
        private void OnLvColumnHeaderClick(object sender, ColumnClickEventArgs e)
        {
            // The visible view decides the sort state, whichever view raised the click. Clicking
            // the current sort column toggles the order, and clicking any other column sorts by it
            // in ascending order.
            EXListView lView = m_bShowAllComponents ? m_lvAllComponents : m_lvCollapsed;

            // check if not sorted by this column already
            if (e.Column == lView.SortColumn)
            {
                // reverse the order
                if (lView.Order == SortOrder.Ascending)
                {
                    lView.Order = SortOrder.Descending;
                }
                else
                {
                    lView.Order = SortOrder.Ascending;
                }
            }
            else
            {
                // set the column to sort by and sort in ascending order
                lView.SortColumn = e.Column;
                lView.Order = SortOrder.Ascending;
            }

            // Call the sort method to manually sort
            ChangeColumnSorting();

            // send the event out that the user has clicked a column header and changed the sorting...
            if(ColumnHeaderClicked != null)
                ColumnHeaderClicked(this, e);
        }

        /// <summary>
        /// This function is called if a list object is added or removed from the
        /// listviews.
        /// </summary>
        private void UpdateListviewSelections()
        {
            // The selection handlers are detached while the selection is rebuilt from the stored
            // id lists. Otherwise every programmatic change would run UpdateSelectedDeviceLists
            // and overwrite those same lists partway through this loop.
            m_lvAllComponents.SelectedIndexChanged -= OnDevicesListViewIndexChanged;
            m_lvAllComponents.VirtualItemsSelectionRangeChanged -= OnDevicesListViewVirtualItemsSelectionRangeChanged;
            m_lvCollapsed.SelectedIndexChanged -= OnDevicesListViewIndexChanged;
            m_lvCollapsed.VirtualItemsSelectionRangeChanged -= OnDevicesListViewVirtualItemsSelectionRangeChanged;

            UnselectAll(m_lvAllComponents);
            UnselectAll(m_lvCollapsed);

            // Items are matched through their Tag, which must hold a boxed ulong. Any other type
            // makes the cast throw.
            for (int i = 0; i < m_lvCollapsed.Items.Count; ++i)
            {
                ListViewItem lvi = m_lvCollapsed.Items[i];
                if (m_selectedLogicalDevices.Contains((ulong)lvi.Tag))
                {
                    lvi.Selected = true;
                }
            }

            for (int i = 0; i < m_lvAllComponents.Items.Count; ++i)
            {
                ListViewItem lvi = m_lvAllComponents.Items[i];
                // Items drawn in the unsupported colour are never reselected, matching the
                // filtering done when the user makes a selection.
                if (m_selectedPhysicalDevices.Contains((ulong)lvi.Tag) && lvi.ForeColor != Constants.UnsupportedColor)
                {
                    lvi.Selected = true;
                }
            }

            m_lvAllComponents.SelectedIndexChanged += OnDevicesListViewIndexChanged;
            m_lvAllComponents.VirtualItemsSelectionRangeChanged += OnDevicesListViewVirtualItemsSelectionRangeChanged;
            m_lvCollapsed.SelectedIndexChanged += OnDevicesListViewIndexChanged;
            m_lvCollapsed.VirtualItemsSelectionRangeChanged += OnDevicesListViewVirtualItemsSelectionRangeChanged;
        }

        /// <summary>
        /// Updates the selected device list and the selected component list.
        /// </summary>
        private void UpdateSelectedDeviceLists()
        {
            // NOTE: We are currently supporting the possibility to select multiple physical devices 
            // with their respective components, which results in that both aggregated _and_ physical 
            // devices are selected.
            //
            // Another thought was to only allow a list of logical OR physical devices at the same time, 
            // e.g. as soon as a physical device is selected, only physical devices or components may be 
            // selected and no logical devices be part of the selection.
            m_selectedLogicalDevices.Clear();
            foreach (int i in m_lvCollapsed.SelectedIndices)
            {
                ListViewItem lvi = m_lvCollapsed.Items[i];
                ulong logicalDeviceID = (ulong)lvi.Tag;
                if (!m_selectedLogicalDevices.Contains(logicalDeviceID))
                {
                    m_selectedLogicalDevices.Add(logicalDeviceID);
                }
            }

            // Both lists are rebuilt from both list views on every change, so a selection made in
            // the hidden view is kept as well. The stored lists, not the views, are the source
            // UpdateListviewSelections restores from after sorting or removal.
            m_selectedPhysicalDevices.Clear();
            foreach (int i in m_lvAllComponents.SelectedIndices)
            {
                ListViewItem lvi = m_lvAllComponents.Items[i];
                ulong physDeviceID = (ulong)lvi.Tag;
                if (!m_selectedPhysicalDevices.Contains(physDeviceID))
                {
                    m_selectedPhysicalDevices.Add(physDeviceID);
                }
            }
        }

        /// <summary>
        /// Clearing SelectedIndices deselects every item of the view in one call, including virtual
        /// items.
        /// </summary>
        private static void UnselectAll(ListView lv)
        {
            lv.SelectedIndices.Clear();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(DeviceUploadControl));
            this.imageList1 = new ImageList(this.components);
            this.m_lvCollapsed = new EXListView();
            this.columnHeader1 = new ColumnHeader();
            this.columnHeader2 = new ColumnHeader();
            this.columnHeader3 = new ColumnHeader();
            this.columnHeader4 = new ColumnHeader();
            this.columnHeader5 = new ColumnHeader();
            this.columnHeader10 = new ColumnHeader();
            this.columnHeader6 = new ColumnHeader();
            this.columnHeader11 = new ColumnHeader();
            this.chComponentColl = new ColumnHeader();
            this.columnHeader7 = new ColumnHeader();
            this.columnHeader8 = new ColumnHeader();
            this.columnHeader9 = new ColumnHeader();
            this.m_lvAllComponents = new EXListView();
            this.chDevicename = new ColumnHeader();
            this.chHostname = new ColumnHeader();
            this.chSerialnumber = new ColumnHeader();
            this.chInventorycode = new ColumnHeader();
            this.chRole = new ColumnHeader();
            this.chIPAddress = new ColumnHeader();
            this.chPort = new ColumnHeader();
            this.chMACaddress = new ColumnHeader();
            this.chComponent = new ColumnHeader();
            this.chVersion = new ColumnHeader();
            this.chUploadstate = new ColumnHeader();
            this.chProgress = new ColumnHeader();
            this.SuspendLayout();
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "up");
            this.imageList1.Images.SetKeyName(1, "down");
            // 
            // m_lvCollapsed
            // 
            this.m_lvCollapsed.Columns.AddRange(new ColumnHeader[] {
                this.columnHeader1,
                this.columnHeader2,
                this.columnHeader3,
                this.columnHeader4,
                this.columnHeader5,
                this.columnHeader10,
                this.columnHeader6,
                this.columnHeader11,
                this.chComponentColl,
                this.columnHeader7,
                this.columnHeader8,
                this.columnHeader9});
            this.m_lvCollapsed.Dock = DockStyle.Fill;
            this.m_lvCollapsed.FullRowSelect = true;
            this.m_lvCollapsed.GridLines = true;
            this.m_lvCollapsed.Location = new Point(0, 0);
            this.m_lvCollapsed.Name = "m_lvCollapsed";
            this.m_lvCollapsed.Order = SortOrder.Ascending;
            this.m_lvCollapsed.OwnerDraw = true;
            this.m_lvCollapsed.Size = new Size(888, 465);
            this.m_lvCollapsed.SmallImageList = this.imageList1;
            this.m_lvCollapsed.SortColumn = 0;
            this.m_lvCollapsed.TabIndex = 0;
            this.m_lvCollapsed.UseCompatibleStateImageBehavior = false;
            this.m_lvCollapsed.View = View.Details;
            this.m_lvCollapsed.VirtualMode = true;
            this.m_lvCollapsed.Visible = false;
            this.m_lvCollapsed.ColumnClick += new ColumnClickEventHandler(this.OnLvColumnHeaderClick);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "Device name";
            this.columnHeader1.Width = 102;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Domain name";
            this.columnHeader2.Width = 102;
            // 
            // columnHeader3
            // 
            this.columnHeader3.Text = "Serial number";
            this.columnHeader3.Width = 138;
            // 
            // columnHeader4
            // 
            this.columnHeader4.Text = "Inventory code";
            this.columnHeader4.Width = 127;
            // 
            // columnHeader5
            // 
            this.columnHeader5.Text = "Role";
            this.columnHeader5.Width = 111;
            // 
            // columnHeader10
            // 
            this.columnHeader10.Text = "IP address";
            this.columnHeader10.Width = 71;
            // 
            // columnHeader6
            // 
            this.columnHeader6.Text = "Port";
            this.columnHeader6.Width = 54;
            // 
            // columnHeader11
            // 
            this.columnHeader11.Text = "MAC address";
            this.columnHeader11.Width = 83;
            // 
            // chComponentColl
            // 
            this.chComponentColl.Text = "Component";
            this.chComponentColl.Width = 0;
            // 
            // columnHeader7
            // 
            this.columnHeader7.Text = "Version";
            this.columnHeader7.Width = 78;
            // 
            // columnHeader8
            // 
            this.columnHeader8.Text = "State";
            this.columnHeader8.Width = 82;
            // 
            // columnHeader9
            // 
            this.columnHeader9.Text = "Progress";
            this.columnHeader9.Width = 116;
            // 
            // m_lvAllComponents
            // 
            this.m_lvAllComponents.Columns.AddRange(new ColumnHeader[] {
                this.chDevicename,
                this.chHostname,
                this.chSerialnumber,
                this.chInventorycode,
                this.chRole,
                this.chIPAddress,
                this.chPort,
                this.chMACaddress,
                this.chComponent,
                this.chVersion,
                this.chUploadstate,
                this.chProgress});
            this.m_lvAllComponents.Dock = DockStyle.Fill;
            this.m_lvAllComponents.FullRowSelect = true;
            this.m_lvAllComponents.GridLines = true;
            this.m_lvAllComponents.Location = new Point(0, 0);
            this.m_lvAllComponents.Name = "m_lvAllComponents";
            this.m_lvAllComponents.Order = SortOrder.Ascending;
            this.m_lvAllComponents.OwnerDraw = true;
            this.m_lvAllComponents.Size = new Size(888, 465);
            this.m_lvAllComponents.SmallImageList = this.imageList1;
            this.m_lvAllComponents.SortColumn = 0;
            this.m_lvAllComponents.TabIndex = 0;
            this.m_lvAllComponents.UseCompatibleStateImageBehavior = false;
            this.m_lvAllComponents.View = View.Details;
            this.m_lvAllComponents.VirtualMode = true;
            this.m_lvAllComponents.Visible = false;
            this.m_lvAllComponents.ColumnClick += new ColumnClickEventHandler(this.OnLvColumnHeaderClick);
            // 
            // chDevicename
            // 
            this.chDevicename.Text = "Device name";
            this.chDevicename.Width = 102;
            // 
            // chHostname
            // 
            this.chHostname.Text = "Domain name";
            this.chHostname.Width = 102;
            // 
            // chSerialnumber
            // 
            this.chSerialnumber.Text = "Serial number";
            this.chSerialnumber.Width = 95;
            // 
            // chInventorycode
            // 
            this.chInventorycode.Text = "Inventory code";
            this.chInventorycode.Width = 170;
            // 
            // chRole
            // 
            this.chRole.Text = "Role";
            this.chRole.Width = 111;
            // 
            // chIPAddress
            // 
            this.chIPAddress.Text = "IP address";
            // 
            // chPort
            // 
            this.chPort.Text = "Port";
            // 
            // chMACaddress
            // 
            this.chMACaddress.Text = "MAC address";
            // 
            // chComponent
            // 
            this.chComponent.Text = "Component";
            this.chComponent.Width = 80;
            // 
            // chVersion
            // 
            this.chVersion.Text = "Version";
            // 
            // chUploadstate
            // 
            this.chUploadstate.Text = "State";
            this.chUploadstate.Width = 82;
            // 
            // chProgress
            // 
            this.chProgress.Text = "Progress";
            this.chProgress.Width = 116;
            // 
            // DeviceUploadControl
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.m_lvCollapsed);
            this.Controls.Add(this.m_lvAllComponents);
            this.DoubleBuffered = true;
            this.Name = "DeviceUploadControl";
            this.Size = new Size(888, 465);
            this.ResumeLayout(false);
        }

        #endregion

        #region Member variables.

        /// <summary>
        /// The index of the component column which is always hidden in the collapsed listview.
        /// </summary>
        private const int ComponentColumnIndex = 8;

        /// <summary>
        /// A flag that indicates whether the advanced/bridge components are to be shown
        /// </summary>
        private bool m_bAdvancedMode;

        /// <summary>
        /// Stores the supported components.
        /// </summary>
        private ReadOnlyCollection<OmneoComponent> m_supportedComponents;

        /// <summary>
        /// Determines whether all components or the aggregated view should be displayed in the listview.
        /// </summary>
        private bool m_bShowAllComponents;

        /// <summary>
        /// A list of the indices of the selected physical devices.
        /// 
        /// NOTE: The list of selected items is stored in the control instead using
        /// the built-in ListView.SelectedItems, since this list may change during
        /// add/remove of devices to the ListView.
        /// </summary>
        private List<ulong> m_selectedPhysicalDevices;

        /// <summary>
        /// A list of the indices of the selected logical devices.
        /// 
        /// NOTE: The list of selected items is stored in the control instead using
        /// the built-in ListView.SelectedItems, since this list may change during
        /// add/remove of devices to the ListView.
        /// </summary>
        private List<ulong> m_selectedLogicalDevices;

        /// <summary>
        /// A list of partially discovered logical devices.
        /// </summary>
        private List<ulong> m_partiallyDiscoveredLogicalDevices;

        /// <summary>
        /// A list of failed discovered logical devices.
        /// </summary>
        private List<ulong> m_failedDiscoveredLogicalDevices;

        /// <summary>
        /// A bool array with the columns that are currently displayed or hidden.
        /// </summary>
        private bool[] m_colsVisible;

        private IContainer components;
        private EXListView m_lvAllComponents;
        private ColumnHeader chDevicename;
        private ColumnHeader chHostname;
        private ColumnHeader chSerialnumber;
        private ColumnHeader chInventorycode;
        private ColumnHeader chRole;
        private ColumnHeader chPort;
        private ColumnHeader chComponent;
        private ColumnHeader chVersion;
        private ColumnHeader chProgress;
        private ImageList imageList1;
        private ColumnHeader chUploadstate;
        private EXListView m_lvCollapsed;
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;
        private ColumnHeader columnHeader3;
        private ColumnHeader columnHeader4;
        private ColumnHeader columnHeader5;
        private ColumnHeader columnHeader8;
        private ColumnHeader columnHeader9;
        private ColumnHeader columnHeader6;
        private ColumnHeader chComponentColl;
        private ColumnHeader columnHeader7;
        private ColumnHeader columnHeader10;
        private ColumnHeader columnHeader11;
        private ColumnHeader chIPAddress;
        private ColumnHeader chMACaddress;

        #endregion
    }
}
