/*
 * Read-only dialog that lists firmware files. SetAvailableFirmware fills the list in one of two
 * layouts chosen by AdvancedMode, so the mode must be set before the list is filled. Any selection
 * is undone as soon as it happens, and in simple mode column 1 is hidden and cannot be resized.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.ObjectModel;

using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    public partial class AvailableFirmwareWindow : Form
    {
        private bool m_bAdvancedMode;

        public AvailableFirmwareWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Column 1 holds the component and gets a width (100) only in advanced mode; at width 0 it
        /// is hidden.
        /// </summary>
        public bool AdvancedMode
        {
            get { return m_bAdvancedMode; }
            set 
            {
                m_bAdvancedMode = value;
                if (false == m_bAdvancedMode)
                {
                    m_lvFirmware.Columns[1].Width = 0;
                }
                else
                {
                    m_lvFirmware.Columns[1].Width = 100;
                }
            }
        }

        /// <summary>
        /// Initialize display with contents of available firmware
        /// </summary>
        /// <param name="availableFirmware">The available firmware</param>
        public void SetAvailableFirmware(ReadOnlyCollection<FirmwareImageFileInfo> availableFirmware)
        {
            List<string[]> items = new List<string[]>();
            // Advanced layout: one row per image header, with that header's component, version,
            // description and size, and the file's model name and file name.
            if (m_bAdvancedMode)
            {
                foreach (FirmwareImageFileInfo info in availableFirmware)
                {
                    string firmwareImageFilename = info.FileName;
                    string modelName = info.ModelName;

                    foreach (var fih in info.Headers)
                    {
                        items.Add(new string[] {
                            modelName,
                            fih.Component.ToString(),
                            fih.Version,
                            fih.Description,
                            UploadHelpers.GetSizeString(fih.Size),
                            firmwareImageFilename
                        });
                    }
                }
            }
            else
            {
                // Show only one line per individual .fwl file.  Add up the size and use the 
                // version of the 'generic' FIH embedded in the .fwl file, if it exists.
                foreach (FirmwareImageFileInfo info in availableFirmware)
                {
                    string firmwareImageFilename = info.FileName;
                    string modelName = info.ModelName; 
                    string version = info.ModelVersion;
                    string description = info.ModelDescription;
                    int sizeInBytes = 0;

                    // Sizes are summed over all headers: headers of 1000 and 2048 bytes give 3048
                    // for the size text.
                    foreach (var fih in info.Headers)
                    {
                        sizeInBytes += fih.Size;
                        // When the file has no model version, a system or model header supplies
                        // the version and description. Once a non-empty version is found, later
                        // headers do not replace it.
                        if (string.IsNullOrEmpty(version))
                        {
                            //Use the first 'system' or 'model' component as model level
                            if (OmneoComponent.SystemFirmware == fih.Component || OmneoComponent.ModelFirmware == fih.Component)
                            {
                                version = fih.Version;
                                description = fih.Description;
                            }
                        }
                    }

                    // Column 1 stays empty in this layout, matching the hidden column.
                    items.Add(new string[] {
                        modelName,
                        string.Empty,
                        version, description,
                        UploadHelpers.GetSizeString(sizeInBytes),
                        firmwareImageFilename
                    });
                }
            }

            // The whole list is replaced between BeginUpdate and EndUpdate so that it redraws only
            // once.
            m_lvFirmware.BeginUpdate();
            m_lvFirmware.Items.Clear();
            foreach (string[] subitems in items)
            {
                m_lvFirmware.Items.Add(new ListViewItem(subitems));
            }
            m_lvFirmware.EndUpdate();
        }

        /// <summary>
        /// Every selection is cleared as soon as it is made, which keeps the list display-only.
        /// </summary>
        private void OnLvSelectedIndexChanged(object sender, EventArgs e)
        {
            foreach (ListViewItem lvi in m_lvFirmware.SelectedItems)
            {
                lvi.Selected = false;
            }
        }

        /// <summary>
        /// In simple mode, any attempt to resize column 1 is cancelled and its width held at 0.
        /// </summary>
        private void OnColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e)
        {
            if (!m_bAdvancedMode && (1 == e.ColumnIndex))
            {
                e.NewWidth = 0;
                e.Cancel = true;
            }
        }
    }
}
