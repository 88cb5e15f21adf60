/*
 * Holds the window size, position and state, the column widths, the visible columns and the sort
 * state for the main device list and for the available-firmware and select-firmware lists.
 * UserGuiSettingsAccess reads and writes it with XmlSerializer, which works on the public
 * read/write properties and needs the implicit parameterless constructor. The field initializers
 * act as defaults: if loading fails, the loader keeps a fresh instance, and if an element is
 * missing from the file, that property keeps its initial value.
 */
#region Imports

using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

#endregion Imports

namespace Ixdalin.Omneo.FirmwareUploadTool.Helpers
{
    [Serializable]
    public class GuiSettings
    {
        #region Fields

        /// <summary>
        /// The main window opens at 1000x750, at (100,100), in the Normal state until saved values
        /// replace these.
        /// </summary>
        private Size m_windowSize = new Size(1000, 750);
        private Point m_windowLocation = new Point(100, 100);
        private FormWindowState m_windowState = FormWindowState.Normal;
        /// <summary>
        /// Twelve widths, one for each device list column by index; entry i pairs with entry i of
        /// m_columnsVisible, so both arrays should stay the same length.
        /// </summary>
        private int[] m_columnWidths = { 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100 };
        /// <summary>
        /// With these defaults columns 0 and 8 to 11 are shown and the seven in between are hidden.
        /// </summary>
        private bool[] m_columnsVisible = { true, false, false, false, false, false, false, false, true, true, true, true };
        /// <summary>
        /// -1 means no sort column, which matches SortOrder.None below.
        /// </summary>
        private int m_columnSort = -1;
        private SortOrder m_sortOrder = SortOrder.None;

        private Size m_availableFirmwareWindowSize = new Size(850, 401);
        private Point m_availableFirmwareWindowLocation = new Point(100, 100);
        /// <summary>
        /// Six widths, one for each column of the available-firmware list, in column order.
        /// </summary>
        private int[] m_availableFirmwareColumnWidths = { 100, 98, 63, 246, 53, 560 };
        private int m_availableFirmwareColumnSort = -1;
        private SortOrder m_availableFirmwareSortOrder = SortOrder.None;
        private Size m_selectFirmwareWindowSize = new Size(850, 401);
        private Point m_selectFirmwareWindowLocation = new Point(100, 100);
        /// <summary>
        /// Five widths for the select-firmware list; this list has one column fewer than the
        /// available-firmware list.
        /// </summary>
        private int[] m_selectFirmwareColumnWidths = { 85, 65, 374, 50, 500 };
        private int m_selectFirmwareColumnSort = -1;
        private SortOrder m_selectFirmwareSortOrder = SortOrder.None;

        #endregion Fields

        #region Properties

        public Size WindowSize
        {
            get { return m_windowSize; }
            set { Debug.Assert(value != null); m_windowSize = value; }
        }

        public Point WindowLocation
        {
            get { return m_windowLocation; }
            set { Debug.Assert(value != null); m_windowLocation = value; }
        }

        public FormWindowState WindowState
        {
            get { return m_windowState; }
            set { m_windowState = value; }
        }

        /// <summary>
        /// The getter returns the stored array itself, so changing its elements changes the
        /// settings that Store later writes, without going through the setter.
        /// </summary>
        public int[] ColumnWidths
        {
            get { return m_columnWidths; }
            set { Debug.Assert(value != null); m_columnWidths = value; }
        }

        public bool[] ColumnsVisible
        {
            get { return m_columnsVisible; }
            set { Debug.Assert(value != null); m_columnsVisible = value; }
        }

        /// <summary>
        /// This index should be -1 or a valid column of the 12 entries above.
        /// </summary>
        public int ColumnSort
        {
            get { return m_columnSort; }
            set { m_columnSort = value; }
        }

        public SortOrder SortOrder
        {
            get { return m_sortOrder; }
            set { m_sortOrder = value; }
        }

        public Size AvailableFirmwareWindowSize
        {
            get { return m_availableFirmwareWindowSize; }
            set { Debug.Assert(value != null); m_availableFirmwareWindowSize = value; }
        }

        public Point AvailableFirmwareWindowLocation
        {
            get { return m_availableFirmwareWindowLocation; }
            set { Debug.Assert(value != null); m_availableFirmwareWindowLocation = value; }
        }

        public int[] AvailableFirmwareColumnWidths
        {
            get { return m_availableFirmwareColumnWidths; }
            set { Debug.Assert(value != null); m_availableFirmwareColumnWidths = value; }
        }

        public int AvailableFirmwareColumnSort
        {
            get { return m_availableFirmwareColumnSort; }
            set { m_availableFirmwareColumnSort = value; }
        }

        public SortOrder AvailableFirmwareSortOrder
        {
            get { return m_availableFirmwareSortOrder; }
            set { m_availableFirmwareSortOrder = value; }
        }

        public Size SelectFirmwareWindowSize
        {
            get { return m_selectFirmwareWindowSize; }
            set { Debug.Assert(value != null); m_selectFirmwareWindowSize = value; }
        }

        public Point SelectFirmwareWindowLocation
        {
            get { return m_selectFirmwareWindowLocation; }
            set { Debug.Assert(value != null); m_selectFirmwareWindowLocation = value; }
        }

        public int[] SelectFirmwareColumnWidths
        {
            get { return m_selectFirmwareColumnWidths; }
            set { Debug.Assert(value != null); m_selectFirmwareColumnWidths = value; }
        }

        public int SelectFirmwareColumnSort
        {
            get { return m_selectFirmwareColumnSort; }
            set { m_selectFirmwareColumnSort = value; }
        }

        public SortOrder SelectFirmwareSortOrder
        {
            get { return m_selectFirmwareSortOrder; }
            set { m_selectFirmwareSortOrder = value; }
        }

        #endregion Properties
    }
}
