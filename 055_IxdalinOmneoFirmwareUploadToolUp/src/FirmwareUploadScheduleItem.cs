namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    using System.Collections.ObjectModel;

    /// <summary>
    /// Class to manage list of device with the same file to be uploaded
    /// </summary>
    public class FirmwareUploadScheduleItem
    {
        /// <summary>
        /// Gets the logical device ids.
        /// </summary>
        /// <value>The logical device ids.</value>
        public ReadOnlyCollection<ulong> LogicalDeviceIds
        {
            get
            {
                // Returns the collection passed to the constructor, which may be null.
                return this.m_logicalDeviceIds;
            }
        }

        /// <summary>
        /// Gets the selected firmware.
        /// </summary>
        /// <value>The selected firmware.</value>
        public string SelectedFirmware
        {
            get
            {
                return this.m_selectedFirmware;
            }
        }

        /// <summary>
        /// The m_logical device ids
        /// </summary>
        private ReadOnlyCollection<ulong> m_logicalDeviceIds;

        /// <summary>
        /// The m_selected firmware
        /// </summary>
        private string m_selectedFirmware;

        /// <summary>
        /// Initializes a new instance of the <see cref="FirmwareUploadScheduleItem"/> class.
        /// </summary>
        /// <param name="logicalDeviceIds">The logical device ids.</param>
        /// <param name="selectedFirmware">The selected firmware.</param>
        public FirmwareUploadScheduleItem(ReadOnlyCollection<ulong> logicalDeviceIds, string selectedFirmware)
        {
            this.m_logicalDeviceIds = logicalDeviceIds;
            this.m_selectedFirmware = selectedFirmware;
        }
    }
}
