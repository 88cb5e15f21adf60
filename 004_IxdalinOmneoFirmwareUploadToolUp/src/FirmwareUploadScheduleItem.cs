/*
 * Pairs a read-only set of logical device ids with one selected firmware string; both are set once
 * in the constructor and exposed only through getters.
 */
using System;
using System.Collections.ObjectModel;
using Ixdalin.Omneo.OcaHostInterface;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class FirmwareUploadScheduleItem
    {
        ReadOnlyCollection<UInt64> m_logicalDeviceIds;
        string m_selectedFirmware;

        public ReadOnlyCollection<UInt64> LogicalDeviceIds
        {
            get { return m_logicalDeviceIds; }
        }
        public string SelectedFirmware
        {
            get { return m_selectedFirmware; }
        }

        public FirmwareUploadScheduleItem(ReadOnlyCollection<UInt64> logicalDeviceIds, string selectedFirmware)
        {
            // Both arguments are stored as passed, with no null check.
            m_logicalDeviceIds = logicalDeviceIds;
            m_selectedFirmware = selectedFirmware;
        }
    }
}
