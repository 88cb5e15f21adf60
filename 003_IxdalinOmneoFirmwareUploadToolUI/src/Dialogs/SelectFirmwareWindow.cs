/*
 * Shows a modal list of firmware image files so the user can pick one to upload, and returns the
 * chosen file name through SelectedFirmware after the dialog closes with OK. The constructor
 * builds one row per image and totals the sizes of the image's headers. When the image itself has
 * no version, a version and description are taken from its headers. Clicking a column header
 * cycles that column through ascending, descending and unsorted; the Sorter comparer orders the
 * rows and UpdateImageKey moves the arrow icon. When a settings object is supplied, window bounds,
 * column widths and sort state are restored from it and stored again on each change.
 */
using Ixdalin.Omneo.FirmwareImageHandling;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Interfaces;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

using OmneoComponent = Ixdalin.Omneo.DataTypes.OmneoComponent;

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    /// <summary>
    /// Columns appear in the order name, version, description, size, file name, and both Sorter and
    /// the saved width array index columns by that position.
    /// </summary>
    public class SelectFirmwareWindow : Form
    {
        #region Private Member Variables
        private ICollection<FirmwareImageFileInfo> m_firmwareImages;
        private IContainer components;
        private Button m_startBtn;
        private Button m_cancelBtn;
        private GroupBox m_gbAvailableFirmware;
        private ListView m_lvFirmware;
        private ColumnHeader m_chModelName;
        private ColumnHeader m_chModelVersion;
        private ColumnHeader m_chModelDescription;
        private ImageList m_lvImageList;
        private HelpProvider m_helpProvider;
        private ColumnHeader m_chSize;
        private ColumnHeader m_chFileName;
        /// <summary>
        /// Column that currently shows a sort arrow, or -1 for none; UpdateImageKey compares it
        /// with the active Sorter's column to find which header icon to clear.
        /// </summary>
        private int m_currentSortColumn = -1;
        /// <summary>
        /// Holds SortOrder.None until settings or a header click set it.
        /// </summary>
        private SortOrder m_currentSortOrder;

        /// <summary>Container of the user defined settings</summary>
        private IFirmwareUploadToolGuiSettings m_userSettings;
        #endregion

        #region Public Properties
        /// <summary>
        /// Returns the file name kept in the Tag of the selected row; reading it with nothing
        /// selected throws, so the start button stays disabled until a row is selected.
        /// </summary>
        public string SelectedFirmware { get { return (string)m_lvFirmware.SelectedItems[0].Tag; } }
        #endregion

        #region Constructor(s)
        /// <summary>
        /// Only builds the controls; the list stays empty and no settings are read or saved.
        /// </summary>
        public SelectFirmwareWindow()
        {
            InitializeComponent();
        }

        public SelectFirmwareWindow(ICollection<FirmwareImageFileInfo> firmwareImages, IFirmwareUploadToolGuiSettings userSettings)
        {
            if (firmwareImages == null)
            {
                throw new ArgumentNullException(nameof(firmwareImages));
            }
            InitializeComponent();

            m_userSettings = userSettings;

            // Without settings the window opens at the designer position, shows no sort arrow and
            // persists nothing.
            if (m_userSettings != null)
            {
                if (Mainwindow.SizeAndLocationValid(m_userSettings.SelectFirmwareWindowLocation, m_userSettings.SelectFirmwareWindowSize))
                {
                    StartPosition = FormStartPosition.Manual;
                    Location = m_userSettings.SelectFirmwareWindowLocation;
                    Size = m_userSettings.SelectFirmwareWindowSize;
                }
                // The handlers are attached after the saved bounds are applied, so restoring them
                // does not write the same values straight back.
                SizeChanged += OnWindowSizeLocationChanged;
                LocationChanged += OnWindowSizeLocationChanged;
                m_currentSortColumn = m_userSettings.SelectFirmwareColumnSort;
                m_currentSortOrder = m_userSettings.SelectFirmwareSortOrder;
                // Widths are applied by position, so the stored array must not hold more entries
                // than the list has columns.
                for (int i = 0; i < userSettings.SelectFirmwareColumnWidths.Length; i++)
                {
                    m_lvFirmware.Columns[i].Width = userSettings.SelectFirmwareColumnWidths[i];
                }
            }

            m_startBtn.Enabled = false;

            m_firmwareImages = firmwareImages;
            foreach (FirmwareImageFileInfo firmwareImage in m_firmwareImages)
            {
                string modelName = firmwareImage.ModelName;
                string modelVersion = firmwareImage.ModelVersion;
                string modelDescription = firmwareImage.ModelDescription;
                // The size is the sum of all header sizes, e.g. headers of 1000 and 2048 bytes
                // give 3048 before formatting.
                int size = 0;
                foreach (FirmwareImageHeader header in firmwareImage.Headers)
                {
                    size += header.Size;
                    // When the image has no model version, the first header for an amplifier or
                    // device application supplies both version and description; once a version has
                    // been found, later headers no longer replace it.
                    if (string.IsNullOrEmpty(modelVersion))
                    {
                        if (header.Component == OmneoComponent.eOCP_APP_AMP || header.Component == OmneoComponent.eOCP_APP_DEVICE)
                        {
                            modelVersion = header.Version;
                            modelDescription = header.Description;
                        }
                    }
                }

                ListViewItem item = new ListViewItem(new string[]
                {
                    modelName,
                    modelVersion,
                    modelDescription,
                    UploadHelpers.GetSizeString(size),
                    firmwareImage.FileName
                });
                // The file name is stored in Tag so SelectedFirmware returns it however the rows
                // are sorted.
                item.Tag = firmwareImage.FileName;
                m_lvFirmware.Items.Add(item);
            }

            // Restores the saved sort; with the defaults (None, -1) the rows are ordered by the
            // version column.
            m_lvFirmware.ListViewItemSorter = new Sorter(m_currentSortOrder, m_currentSortColumn);
            m_lvFirmware.Sort();
            Invalidate();
            // At this point the sorter's column equals m_currentSortColumn, so this call only sets
            // the arrow on a restored sort column.
            UpdateImageKey();
        }
        #endregion

        #region Form Event Handlers
        #region FirmwareImageFileInfo selection
        /// <summary>
        /// Saves every column width in display order whenever any one changes, and stores the
        /// settings immediately.
        /// </summary>
        private void OnColumnWidthChanged(object sender, ColumnWidthChangedEventArgs e)
        {
            List<int> columnWidths = new List<int>();
            for (int i = 0; i < m_lvFirmware.Columns.Count; i++)
            {
                columnWidths.Add(m_lvFirmware.Columns[i].Width);
            }
            if (m_userSettings != null)
            {
                m_userSettings.SelectFirmwareColumnWidths = columnWidths.ToArray();
                ((IFirmwareUploadToolSettings)m_userSettings).Store();
            }
        }

        /// <summary>Called when the selection of the FirmwareImageFileInfo has changed</summary>
        /// <param name="sender">The parameter is not used.</param>
        /// <param name="e">The parameter is not used.</param>
        private void OnSelectedIndexChanged(object sender, EventArgs e)
        {
            m_startBtn.Enabled = m_lvFirmware.SelectedIndices.Count > 0;
        }

        /// <summary>a column header has been clicked, update sort order of listview</summary>
        /// <param name="sender">the ListView that sends the event</param>
        /// <param name="e">the event information</param>
        private void OnLvColumnHeaderClick(object sender, ColumnClickEventArgs e)
        {
            if (sender is ListView lv)
            {
                int newSortColumn = e.Column;
                // Clicking the column that is already sorted steps it from ascending to
                // descending, and from descending to unsorted with column -1; clicking any other
                // column starts an ascending sort.
                if (lv.ListViewItemSorter is Sorter sorter &&
                    newSortColumn == sorter.ColumnIndex)
                {
                    if (sorter.Order == SortOrder.Ascending)
                    {
                        m_currentSortOrder = SortOrder.Descending;
                    }
                    else
                    {
                        m_currentSortOrder = SortOrder.None;
                        newSortColumn = -1;
                    }
                }
                else
                {
                    m_currentSortOrder = SortOrder.Ascending;
                }
                // A new Sorter is assigned because it exposes no setters. UpdateImageKey must run
                // while m_currentSortColumn still holds the previous column, so that column's
                // arrow can be cleared.
                lv.ListViewItemSorter = new Sorter(m_currentSortOrder, newSortColumn);
                lv.Sort();
                Invalidate();
                UpdateImageKey();

                if (m_userSettings != null)
                {
                    m_userSettings.SelectFirmwareColumnSort = newSortColumn;
                    m_userSettings.SelectFirmwareSortOrder = m_currentSortOrder;
                    ((IFirmwareUploadToolSettings)m_userSettings).Store();
                }
            }
        }

        /// <summary>Called when the SelectFirmwareWindow changes size or location</summary>
        /// <param name="sender">The parameter is not used.</param>
        /// <param name="e">The parameter is not used.</param>
        private void OnWindowSizeLocationChanged(object sender, EventArgs e)
        {
            // Bounds are not saved while the window is minimized or maximized, so the stored
            // values stay those of the normal window.
            if (WindowState != FormWindowState.Minimized && WindowState != FormWindowState.Maximized && m_userSettings != null)
            {
                m_userSettings.SelectFirmwareWindowLocation = Location;
                m_userSettings.SelectFirmwareWindowSize = Size;
                ((IFirmwareUploadToolSettings)m_userSettings).Store();
            }
        }
        #endregion
        #endregion

        #region Private Functions
        /// <summary>
        /// Syncs the header arrows with the active Sorter. m_currentSortColumn serves as the
        /// previously marked column and is updated to the sorter's column. Example: with column 2
        /// sorted ascending, clicking column 3 clears column 2's icon and shows "up" on column 3.
        /// Clicking column 3 again shows "down". A third click removes the arrow and sets the
        /// column to -1.
        /// </summary>
        private void UpdateImageKey()
        {
            // The previous arrow is cleared only when sorting has moved away from that column,
            // including the move to -1.
            if (m_currentSortColumn >= 0 &&
                m_lvFirmware.Columns.Count > m_currentSortColumn &&
                (m_lvFirmware.ListViewItemSorter as Sorter).ColumnIndex != m_currentSortColumn)
            {
                m_lvFirmware.Columns[m_currentSortColumn].ImageKey = null;
                m_lvFirmware.Columns[m_currentSortColumn].ImageIndex = -1;
                m_lvFirmware.Columns[m_currentSortColumn].TextAlign = HorizontalAlignment.Left;
            }
            if ((m_lvFirmware.ListViewItemSorter as Sorter).ColumnIndex >= 0)
            {
                if ((m_lvFirmware.ListViewItemSorter as Sorter).ColumnIndex != m_currentSortColumn)
                {
                    m_currentSortColumn = (m_lvFirmware.ListViewItemSorter as Sorter).ColumnIndex;
                    m_lvFirmware.Columns[m_currentSortColumn].ImageKey = "up";
                    Invalidate();
                }
                else if (SortOrder.Ascending == (m_lvFirmware.ListViewItemSorter as Sorter).Order)
                {
                    m_lvFirmware.Columns[m_currentSortColumn].ImageKey = "up";
                }
                else
                {
                    m_lvFirmware.Columns[m_currentSortColumn].ImageKey = "down";
                }
            }
            else if (m_currentSortColumn != (m_lvFirmware.ListViewItemSorter as Sorter).ColumnIndex)
            {
                m_currentSortColumn = (m_lvFirmware.ListViewItemSorter as Sorter).ColumnIndex;
                Invalidate();
            }
        }

        private class Sorter : IComparer
        {
            private SortOrder m_order;
            private int m_index;
            public Sorter(SortOrder order, int index)
            {
                m_order = order;
                m_index = index;
            }

            private CaseInsensitiveComparer m_objectCompare = new CaseInsensitiveComparer(CultureInfo.CurrentCulture);

            /// <summary>
            /// Compares the text of one column case-insensitively in the current culture, breaks
            /// ties on the version column (index 1), and negates the result for descending order.
            /// With order None the version column alone decides. Example: "1.10" and "1.9" compare
            /// as text, so "1.10" sorts first.
            /// </summary>
            public int Compare(object x, object y)
            {
                int returnValue = 0;
                // Null items, and items lacking the sorted column, compare as equal.
                if (x != null && y != null)
                {
                    // x and y are list view items, compare the texts of their sub items
                    ListViewItem item1 = x as ListViewItem;
                    ListViewItem item2 = y as ListViewItem;
                    if (m_order != SortOrder.None)
                    {
                        if (item1 != null && item2 != null && item1.SubItems.Count > m_index && item2.SubItems.Count > m_index)
                        {
                            returnValue = m_objectCompare.Compare(item1.SubItems[m_index].Text, item2.SubItems[m_index].Text);
                            //iterate for more fields
                            if (returnValue == 0 && returnValue == 0 && 1 != m_index)
                            {
                                returnValue = m_objectCompare.Compare(item1.SubItems[1].Text, item2.SubItems[1].Text);
                            }
                            if (m_order == SortOrder.Descending)
                            {
                                // The negation also flips the version tie-break, so in descending
                                // order ties are ordered by version descending as well.
                                returnValue = -returnValue;
                            }
                        }
                    }
                    else
                    {
                        // default sort = Version num. (case insensitive)
                        if (item1 != null && item2 != null)
                        {
                            returnValue = m_objectCompare.Compare(item1.SubItems[1].Text, item2.SubItems[1].Text);
                        }
                    }
                }
                return returnValue;
            }
            public SortOrder Order { get { return m_order; } }
            public int ColumnIndex { get { return m_index; } }
        }
        #endregion

        #region Windows Form Designer generated code
        /// <summary>
        /// Only the components container is disposed here, and it owns the image list; the controls
        /// are disposed through the form's own Controls collection.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the controls with localized text and layout from resources. The start and cancel
        /// buttons serve as accept and cancel buttons and close the dialog with OK and Cancel. The
        /// image list names its first two images "up" and "down" for UpdateImageKey.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(SelectFirmwareWindow));
            m_startBtn = new Button();
            m_cancelBtn = new Button();
            m_gbAvailableFirmware = new GroupBox();
            m_lvFirmware = new ListView();
            m_chModelName = new ColumnHeader();
            m_chModelVersion = new ColumnHeader();
            m_chModelDescription = new ColumnHeader();
            m_chSize = new ColumnHeader();
            m_lvImageList = new ImageList(components);
            m_helpProvider = new HelpProvider();
            m_chFileName = new ColumnHeader();
            m_gbAvailableFirmware.SuspendLayout();
            SuspendLayout();
            // 
            // m_startBtn
            // 
            resources.ApplyResources(m_startBtn, "m_startBtn");
            m_startBtn.DialogResult = DialogResult.OK;
            m_startBtn.Name = "m_startBtn";
            m_startBtn.UseVisualStyleBackColor = true;
            // 
            // m_cancelBtn
            // 
            resources.ApplyResources(m_cancelBtn, "m_cancelBtn");
            m_cancelBtn.DialogResult = DialogResult.Cancel;
            m_cancelBtn.Name = "m_cancelBtn";
            m_cancelBtn.UseVisualStyleBackColor = true;
            // 
            // m_gbAvailableFirmware
            // 
            resources.ApplyResources(m_gbAvailableFirmware, "gbAvailableFirmware");
            m_gbAvailableFirmware.Controls.Add(m_lvFirmware);
            m_gbAvailableFirmware.Name = "gbAvailableFirmware";
            m_gbAvailableFirmware.TabStop = false;
            // 
            // m_lvFirmware
            // 
            m_lvFirmware.Columns.AddRange(new ColumnHeader[]
            {
                m_chModelName,
                m_chModelVersion,
                m_chModelDescription,
                m_chSize,
                m_chFileName
            });
            resources.ApplyResources(m_lvFirmware, "m_lvFirmware");
            m_lvFirmware.FullRowSelect = true;
            m_lvFirmware.GridLines = true;
            m_lvFirmware.MultiSelect = false;
            m_lvFirmware.Name = "m_lvFirmware";
            m_lvFirmware.SmallImageList = m_lvImageList;
            m_lvFirmware.UseCompatibleStateImageBehavior = false;
            m_lvFirmware.View = View.Details;
            m_lvFirmware.SelectedIndexChanged += OnSelectedIndexChanged;
            m_lvFirmware.ColumnWidthChanged += OnColumnWidthChanged;
            m_lvFirmware.ColumnClick += OnLvColumnHeaderClick;
            // 
            // column headers
            // 
            resources.ApplyResources(m_chModelName, "columnHeader1");
            resources.ApplyResources(m_chModelVersion, "columnHeader2");
            resources.ApplyResources(m_chModelDescription, "columnHeader3");
            resources.ApplyResources(m_chSize, "columnHeader4");
            // 
            // m_lvImageList
            // 
            m_lvImageList.ImageStream = (ImageListStreamer)resources.GetObject("imageList1.ImageStream");
            m_lvImageList.TransparentColor = Color.Transparent;
            m_lvImageList.Images.SetKeyName(0, "up");
            m_lvImageList.Images.SetKeyName(1, "down");
            // 
            // m_helpProvider
            // 
            resources.ApplyResources(m_helpProvider, "helpProvider1");
            // 
            // m_chFileName
            // 
            resources.ApplyResources(m_chFileName, "columnHeader5");
            // 
            // SelectFirmwareWindow
            // 
            AcceptButton = m_startBtn;
            resources.ApplyResources(this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            CancelButton = m_cancelBtn;
            Controls.Add(m_gbAvailableFirmware);
            Controls.Add(m_cancelBtn);
            Controls.Add(m_startBtn);
            m_helpProvider.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            m_helpProvider.SetHelpNavigator(this, (HelpNavigator)resources.GetObject("$this.HelpNavigator"));
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SelectFirmwareWindow";
            m_helpProvider.SetShowHelp(this, (bool)resources.GetObject("$this.ShowHelp"));
            ShowIcon = false;
            ShowInTaskbar = false;
            m_gbAvailableFirmware.ResumeLayout(false);
            ResumeLayout(false);
        }
        #endregion
    }
}
