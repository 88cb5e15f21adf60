#pragma warning disable CA1012 // UsePropertiesWhereAppropriate
#pragma warning disable CA1502 // MethodMaintainabilityIndexAndCyclomaticComplexityAndClassCoupling
#pragma warning disable CA1505 // IgnoreMaintainabilityAndCyclomaticComplexity
#pragma warning disable CA1506 // IgnoreMaintainabilityAndCyclomaticComplexity
#pragma warning disable CA1726 // UsePreferredTerms

#region Using Clauses

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Windows.Forms;

using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Interfaces;

#endregion

namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    /// <summary>
    /// AvailableFirmwareWindow.
    /// </summary>
    public class AvailableFirmwareWindow : Form
    {
        #region Data

        private bool                       m_bAdvancedMode;
        private SortOrder                  m_currentSortOrder;
        private IFirmwareUploadToolGuiSettings m_userSettings;

        /// <summary>
        /// store the current column to sort by value.
        /// </summary>
        private int m_currentSortColumn = -1;
        #endregion

        #region Constructor

        /// <summary>
        /// Constructor - initializes the dialog window.
        /// </summary>
        /// <param name="userSettings">User Settings.</param>
        public AvailableFirmwareWindow(IFirmwareUploadToolGuiSettings userSettings)
        {
            InitializeComponent();

            m_userSettings = userSettings;

            if (m_userSettings != null)
            {
                m_currentSortColumn = m_userSettings.AvailableFirmwareColumnSort;
                m_currentSortOrder  = m_userSettings.AvailableFirmwareSortOrder;

                for (var i = 0; i < userSettings.AvailableFirmwareColumnWidths.Length; i++)
                {
                    m_lvFirmware.Columns[i].Width = userSettings.AvailableFirmwareColumnWidths[i];
                }

                if (Mainwindow.SizeAndLocationValid(m_userSettings.AvailableFirmwareWindowLocation, m_userSettings.AvailableFirmwareWindowSize))
                {
                    StartPosition = FormStartPosition.Manual;
                    Location      = m_userSettings.AvailableFirmwareWindowLocation;
                    Size          = m_userSettings.AvailableFirmwareWindowSize;
                }

                SizeChanged     += OnWindowSizeLocationChanged;
                LocationChanged += OnWindowSizeLocationChanged;
            }
        }

        #endregion

        #region Methods

        #region Public

        /// <summary>
        /// Advanced display mode.
        /// </summary>
        public bool AdvancedMode
        {
            get
            {
                return m_bAdvancedMode;
            }
            set
            {
                m_bAdvancedMode = value;

                // reset column width if needed
                if (!m_bAdvancedMode)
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
        /// Set the available firmware.
        /// </summary>
        /// <param name="availableFirmware">Available firmware files.</param>
        public void SetAvailableFirmware(ReadOnlyCollection<FirmwareImageFileInfo> availableFirmware)
        {
            if (availableFirmware == null)
            {
                throw new ArgumentNullException("availableFirmware");
            }

            var itemsList = new List<string[]>();

            if (m_bAdvancedMode)
            {
                foreach (var firmwareInfo in availableFirmware)
                {
                    var modelName = firmwareInfo.ModelName;

                    foreach (var header in firmwareInfo.Headers)
                    {
                        itemsList.Add(new[] { modelName,
                                              header.Component.ToString(),
                                              header.Version,
                                              header.Description,
                                              UploadHelpers.GetSizeString(header.Size),
                                              firmwareInfo.FileName });
                    }
                }
            }
            else
            {
                foreach (var firmwareInfo in availableFirmware)
                {
                    var modelName        = firmwareInfo.ModelName;
                    var modelVersion     = firmwareInfo.ModelVersion;
                    var modelDescription = firmwareInfo.ModelDescription;
                    var size = 0;

                    foreach (var header in firmwareInfo.Headers)
                    {
                        size += header.Size;

                        if (string.IsNullOrEmpty(modelVersion))
                        {
                            if ((header.Component == OmneoComponent.FPGA) ||
                                (header.Component == OmneoComponent.Application))
                            {
                                modelVersion  = header.Version;
                                modelDescription = header.Description;
                            }
                        }
                    }

                    itemsList.Add(new [] { modelName, string.Empty, modelVersion, modelDescription, UploadHelpers.GetSizeString(size), firmwareInfo.FileName });
                }
            }

            m_lvFirmware.BeginUpdate();
            m_lvFirmware.Items.Clear();
            foreach (var item in itemsList)
            {
                m_lvFirmware.Items.Add(new ListViewItem(item));
            }

            m_lvFirmware.EndUpdate();

            // sort
            m_lvFirmware.ListViewItemSorter = new Sorter(m_currentSortOrder, m_currentSortColumn);
            m_lvFirmware.Sort();
            Invalidate();
            UpdateImageKey();
        }

        #endregion

        #region Private

        #region Event

        /// <summary>
        /// Handling for ListView selected index changed.
        /// </summary>
        /// <param name="sender">ListView sender.</param>
        /// <param name="e">Event object.</param>
        private void OnLvSelectedIndexChanged(object sender, EventArgs e)
        {
            foreach (var lvi in m_lvFirmware.SelectedItems)
            {
                ((ListViewItem)lvi).Selected = false;
            }
        }

        /// <summary>
        /// Handling for column width changed.
        /// </summary>
        /// <param name="sender">ColumnHeader sender.</param>
        /// <param name="e">Event object.</param>
        private void OnColumnWidthChanged(object sender, ColumnWidthChangedEventArgs e)
        {
            var columnWidths = new List<int>();
            for(var i = 0; i < m_lvFirmware.Columns.Count; i++)
            {
                columnWidths.Add(m_lvFirmware.Columns[i].Width);
            }

            if (m_userSettings != null)
            {
                m_userSettings.AvailableFirmwareColumnWidths = columnWidths.ToArray();
                m_userSettings.Store();
            }
        }

        /// <summary>
        /// Handling for column width changing.
        /// </summary>
        /// <param name="sender">ColumnHeader sender.</param>
        /// <param name="e">Event object.</param>
        private void OnColumnWidthChanging(object sender, ColumnWidthChangingEventArgs e)
        {
            if (!m_bAdvancedMode)
            {
                if (e.ColumnIndex == 1)
                {
                    e.NewWidth = 0;
                    e.Cancel = true;
                }
            }
        }

        /// <summary>
        /// Updates the image key.
        /// </summary>
        private void UpdateImageKey()
        {
            // removing the image for the old column to sort by value
            if (m_currentSortColumn >= 0 && m_lvFirmware.Columns.Count > m_currentSortColumn &&
                ((Sorter)m_lvFirmware.ListViewItemSorter).ColumnIndex != m_currentSortColumn)
            {
                m_lvFirmware.Columns[m_currentSortColumn].ImageKey = null;
                m_lvFirmware.Columns[m_currentSortColumn].ImageIndex = -1;
                m_lvFirmware.Columns[m_currentSortColumn].TextAlign = HorizontalAlignment.Left;
            }

            if (((Sorter)m_lvFirmware.ListViewItemSorter).ColumnIndex >= 0)
            {
                if (((Sorter)m_lvFirmware.ListViewItemSorter).ColumnIndex != m_currentSortColumn)
                {
                    m_currentSortColumn = ((Sorter)m_lvFirmware.ListViewItemSorter).ColumnIndex;
                    m_lvFirmware.Columns[m_currentSortColumn].ImageKey = "up";
                    Invalidate();
                }
                else
                {
                    if (SortOrder.Ascending == ((Sorter)m_lvFirmware.ListViewItemSorter).Order)
                    {
                        m_lvFirmware.Columns[m_currentSortColumn].ImageKey = "up";
                    }
                    else
                    {
                        m_lvFirmware.Columns[m_currentSortColumn].ImageKey = "down";
                    }
                }
            }
            else
            {
                if (m_currentSortColumn != ((Sorter)m_lvFirmware.ListViewItemSorter).ColumnIndex)
                {
                    m_currentSortColumn = ((Sorter)m_lvFirmware.ListViewItemSorter).ColumnIndex;
                    Invalidate();
                }
            }
        }

        /// <summary>
        /// Reacts on column click.
        /// </summary>
        /// <param name="sender">ListView sender.</param>
        /// <param name="e">Event object.</param>
        private void OnLvColumnHeaderClick(object sender, ColumnClickEventArgs e)
        {
            var listView         = sender as ListView;

            if (listView != null)
            {
                var clickedColumn    = e.Column;
                var currentAppliedSorter = listView.ListViewItemSorter as Sorter;

                // based on the value of the sortOrder and column index currently applied to the list fire the proper sorter implementation
                if (currentAppliedSorter != null && clickedColumn == currentAppliedSorter.ColumnIndex)
                {
                    if (currentAppliedSorter.Order == SortOrder.Ascending)
                    {
                        m_currentSortOrder = SortOrder.Descending;
                    }
                    else
                    {
                        // for the third click disable sorting
                        m_currentSortOrder = SortOrder.None;
                        clickedColumn = -1;
                    }
                }
                else
                {
                    m_currentSortOrder = SortOrder.Ascending;
                }

                // sort
                listView.ListViewItemSorter = new Sorter(m_currentSortOrder, clickedColumn);
                listView.Sort();
                Invalidate();
                UpdateImageKey();

                // store settings
                if (m_userSettings != null)
                {
                    m_userSettings.AvailableFirmwareColumnSort = clickedColumn;
                    m_userSettings.AvailableFirmwareSortOrder  = m_currentSortOrder;
                    m_userSettings.Store();
                }
            }
        }

        /// <summary>
        /// Reacts on resize and move, not on maximize/minimize or during dragging.
        /// </summary>
        /// <param name="sender">Object send.</param>
        /// <param name="e">Event object.</param>
        private void OnWindowSizeLocationChanged(object sender, EventArgs e)
        {
            if ((WindowState != FormWindowState.Minimized) && (WindowState != FormWindowState.Maximized))
            {
                if (m_userSettings != null)
                {
                    m_userSettings.AvailableFirmwareWindowLocation = Location;
                    m_userSettings.AvailableFirmwareWindowSize     = Size;
                    m_userSettings.Store();
                }
            }
        }

        #endregion

        #endregion

        #endregion

        #region Components

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
#pragma warning disable CA1801
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
#pragma warning restore CA1801

        #region Windows Form Designer generated code
        [SuppressMessage("Microsoft.Maintainability", "CA1502:IgnoreMaintainabilityAndCyclomaticComplexity", Justification = "ignore")]
        private void InitializeComponent()
        {
        	this.components = new System.ComponentModel.Container();
        	System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AvailableFirmwareWindow));
        	this.m_closeBtn = new System.Windows.Forms.Button();
        	this.m_gbFirmware = new System.Windows.Forms.GroupBox();
        	this.m_lvFirmware = new System.Windows.Forms.ListView();
        	this.m_chComponent = new System.Windows.Forms.ColumnHeader();
        	this.m_chFileName = new System.Windows.Forms.ColumnHeader();
        	this.m_chModelVersion = new System.Windows.Forms.ColumnHeader();
        	this.m_chModelName = new System.Windows.Forms.ColumnHeader();
        	this.m_chModelDescription = new System.Windows.Forms.ColumnHeader();
        	this.m_chSize = new System.Windows.Forms.ColumnHeader();
        	this.m_lvImageList = new System.Windows.Forms.ImageList(this.components);
        	this.m_helpProvider = new System.Windows.Forms.HelpProvider();
        	this.m_gbFirmware.SuspendLayout();
        	this.SuspendLayout();
        	// 
        	// m_closeBtn
        	// 
        	resources.ApplyResources(this.m_closeBtn, "m_closeBtn");
        	this.m_closeBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
        	this.m_closeBtn.Name = "m_closeBtn";
        	this.m_closeBtn.UseVisualStyleBackColor = true;
        	// 
        	// m_gbFirmware
        	// 
        	resources.ApplyResources(this.m_gbFirmware, "gbFirmware");
        	this.m_gbFirmware.Controls.Add(this.m_lvFirmware);
        	this.m_gbFirmware.Name = "gbFirmware";
        	this.m_gbFirmware.TabStop = false;
        	// 
        	// m_lvFirmware
        	// 
        	this.m_lvFirmware.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
			this.m_chComponent,
			this.m_chModelName,
			this.m_chFileName,
			this.m_chModelVersion,
			this.m_chModelDescription,
			this.m_chSize});
        	resources.ApplyResources(this.m_lvFirmware, "m_lvFirmware");
        	this.m_lvFirmware.FullRowSelect = true;
        	this.m_lvFirmware.GridLines = true;
        	this.m_lvFirmware.Name = "m_lvFirmware";
        	this.m_lvFirmware.SmallImageList = this.m_lvImageList;
        	this.m_lvFirmware.UseCompatibleStateImageBehavior = false;
        	this.m_lvFirmware.View = System.Windows.Forms.View.Details;
        	this.m_lvFirmware.ColumnWidthChanged += new System.Windows.Forms.ColumnWidthChangedEventHandler(this.OnColumnWidthChanged);
        	this.m_lvFirmware.ColumnWidthChanging += new System.Windows.Forms.ColumnWidthChangingEventHandler(this.OnColumnWidthChanging);
        	this.m_lvFirmware.SelectedIndexChanged += new System.EventHandler(this.OnLvSelectedIndexChanged);
        	this.m_lvFirmware.ColumnClick += new System.Windows.Forms.ColumnClickEventHandler(this.OnLvColumnHeaderClick);
        	// 
        	// m_chComponent
        	// 
        	resources.ApplyResources(this.m_chComponent, "columnHeader2");
        	// 
        	// m_chFileName
        	// 
        	resources.ApplyResources(this.m_chFileName, "columnHeader6");
        	// 
        	// m_chModelVersion
        	// 
        	resources.ApplyResources(this.m_chModelVersion, "columnHeader3");
        	// 
        	// m_chModelName
        	// 
        	resources.ApplyResources(this.m_chModelName, "columnHeader1");
        	// 
        	// m_chModelDescription
        	// 
        	resources.ApplyResources(this.m_chModelDescription, "columnHeader4");
        	// 
        	// m_chSize
        	// 
        	resources.ApplyResources(this.m_chSize, "columnHeader5");
        	// 
        	// m_lvImageList
        	// 
        	this.m_lvImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
        	this.m_lvImageList.TransparentColor = System.Drawing.Color.Transparent;
        	this.m_lvImageList.Images.SetKeyName(0, "up");
        	this.m_lvImageList.Images.SetKeyName(1, "down");
        	// 
        	// m_helpProvider
        	// 
        	resources.ApplyResources(this.m_helpProvider, "helpProvider1");
        	// 
        	// AvailableFirmwareWindow
        	// 
        	this.AcceptButton = this.m_closeBtn;
        	resources.ApplyResources(this, "$this");
        	this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        	this.CancelButton = this.m_closeBtn;
        	this.Controls.Add(this.m_gbFirmware);
        	this.Controls.Add(this.m_closeBtn);
        	this.m_helpProvider.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
        	this.m_helpProvider.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
        	this.MaximizeBox = false;
        	this.MinimizeBox = false;
        	this.Name = "AvailableFirmwareWindow";
        	this.m_helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
        	this.ShowIcon = false;
        	this.ShowInTaskbar = false;
        	this.m_gbFirmware.ResumeLayout(false);
        	this.ResumeLayout(false);
        }

        #endregion

        private Button                   m_closeBtn;
        private GroupBox                 m_gbFirmware;
        private ListView                 m_lvFirmware;
        private ColumnHeader             m_chModelName;
        private ColumnHeader             m_chComponent;
        private ColumnHeader             m_chModelVersion;
        private ColumnHeader             m_chModelDescription;
        private ColumnHeader             m_chSize;
        private System.Windows.Forms.ImageList m_lvImageList;
        private HelpProvider             m_helpProvider;
		private System.Windows.Forms.ColumnHeader m_chFileName;

        #endregion

        #region Nested classes

        /// <summary>
        /// The Sorter class used to sort the list view items.
        /// </summary>
        /// <remarks>
        /// Initializes a new instance of the <see cref="Sorter"/> class.
        /// </remarks>
        /// <param name="order"> The list view sort order. </param>
        /// <param name="index"> The index of the column to be sorted. </param>
        private class Sorter : IComparer
        {
            #region Private fields

            /// <summary>
            /// The list view sort order.
            /// </summary>
            private readonly SortOrder m_order;

            /// <summary>
            /// The list view column index.
            /// </summary>
            private readonly int m_index;

            /// <summary>
            /// Performs a case-insensitive comparison of two objects of the same type and returns a value indicating whether one is less than, equal to, or greater than the other.
            /// </summary>
            private CaseInsensitiveComparer m_objectCompare = new CaseInsensitiveComparer(System.Globalization.CultureInfo.CurrentCulture);

            #endregion

            #region Constructor

            public Sorter(SortOrder order, int index)
            {
                m_order = order;
                m_index = index;
            }

            #endregion

            #region Public methods

#pragma warning disable CA1062
            public int Compare(object x, object y)
            {
                int result = 0;

                if (x != null && y != null)
                {
                    // Convert the objects to the correct type.
                    var lviX = x as ListViewItem;
                    var lviY = y as ListViewItem;

                    // check if sorting order is different from None
                    if (SortOrder.None != Order)
                    {
                        // Compare the two items.
                        if (lviX != null && lviY != null && lviX.SubItems.Count > m_index && lviY.SubItems.Count > m_index)
                        {
                            if (m_index != 4)
                            {
                                result = m_objectCompare.Compare(lviX.SubItems[m_index].Text, lviY.SubItems[m_index].Text);
                            }
                            else
                            {
                                // try to compare the size values
                                result = UploadHelpers.GetSizeBytes(lviX.SubItems[m_index].Text).CompareTo(UploadHelpers.GetSizeBytes(lviY.SubItems[m_index].Text));
                            }

                            // try to sort by other columns if comparison result is 0
                            if (result == 0)
                            {
                                if (result == 0 && 0 != m_index)
                                {
                                    result = m_objectCompare.Compare(lviX.SubItems[0].Text, lviY.SubItems[0].Text);
                                }

                                if (result == 0 && 2 != m_index)
                                {
                                    result = m_objectCompare.Compare(lviX.SubItems[2].Text, lviY.SubItems[2].Text);
                                }
                            }

                            if (m_order == SortOrder.Descending)
                            {
                                result = -result;
                            }
                        }
                    }
                    else
                    {
                        // Compare the two items.
                        if (lviX != null && lviY != null)
                        {
                            result = m_objectCompare.Compare(lviX.SubItems[0].Text, lviY.SubItems[0].Text);

                            if (result == 0)
                            {
                                result = m_objectCompare.Compare(lviX.SubItems[2].Text,
                                                                 lviY.SubItems[2].Text);
                            }
                        }
                    }
                }

                return result;
            }
#pragma warning restore CA1062

            /// <summary>
            /// Gets the sorting order.
            /// </summary>
            public SortOrder Order
            {
                get
                {
                    return m_order;
                }
            }

            /// <summary>
            /// The column to sort by.
            /// </summary>
            public int ColumnIndex
            {
                get
                {
                    return m_index;
                }
            }

            #endregion
        }
        #endregion
    }
}
