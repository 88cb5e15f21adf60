/*
 * Adds to the upload settings the state of the tool's windows: a user image folder, a list of
 * identities, and for the main, available-firmware and select-firmware windows their size,
 * location, column widths and sort. Only the main window also keeps its window state and column
 * visibility.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Ixdalin.Omneo.Interfaces
{
    /// <summary>
    /// Settings of the firmware upload tool's windows, on top of the upload settings (implemented by UserGuiSettingsAccess).
    /// </summary>
    public interface IFirmwareUploadToolGuiSettings : IFirmwareUploadToolSettings
    {
        string UserImageFolder { get; set; }

        List<string> Identities { get; set; }

        /// <summary>PSK identity as shown to the user</summary>
        string SelectedIdentityUI { get; set; }

        Size WindowSize { get; set; }

        Point WindowLocation { get; set; }

        /// <summary>
        /// The WinForms FormWindowState, so the value is normal, minimized or maximized.
        /// </summary>
        FormWindowState WindowState { get; set; }

        int[] ColumnWidths { get; set; }

        bool[] ColumnsVisible { get; set; }

        int ColumnSort { get; set; }

        /// <summary>
        /// The WinForms SortOrder, so a list can also be stored as unsorted (None) as well as
        /// ascending or descending.
        /// </summary>
        SortOrder SortOrder { get; set; }

        /// <summary>
        /// This window and the select-firmware window each keep their own size, location, widths
        /// and sort, apart from the main window's.
        /// </summary>
        Size AvailableFirmwareWindowSize { get; set; }

        Point AvailableFirmwareWindowLocation { get; set; }

        int[] AvailableFirmwareColumnWidths { get; set; }

        int AvailableFirmwareColumnSort { get; set; }

        SortOrder AvailableFirmwareSortOrder { get; set; }

        Size SelectFirmwareWindowSize { get; set; }

        Point SelectFirmwareWindowLocation { get; set; }

        int[] SelectFirmwareColumnWidths { get; set; }

        int SelectFirmwareColumnSort { get; set; }

        SortOrder SelectFirmwareSortOrder { get; set; }
    }
}
