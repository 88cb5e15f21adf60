using System;
using System.Collections.Generic;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Class for holding the communication context state for event listeners.
    /// </summary>
    public class GUILogicalDeviceStatusEventArgs : EventArgs
    {
        /// <summary>
        /// key = logical device id
        /// value = device status for this update
        /// </summary>
        private Dictionary<UInt64, FirmwareUploadStatus> m_status;

        /// <summary>
        /// Logical device id and status
        /// </summary>
        public Dictionary<UInt64, FirmwareUploadStatus> Status { get { return m_status; } }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="logicalDeviceId">logical UINT 64 device id</param>
        /// <param name="status">new status</param>
        public GUILogicalDeviceStatusEventArgs(UInt64 logicalDeviceId, FirmwareUploadStatus status)
        {
            // The single-entry form lets a sender report one logical device with the same Status
            // shape listeners use for batches.
            m_status = new Dictionary<UInt64, FirmwareUploadStatus>();
            m_status.Add(logicalDeviceId, status);
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="status">Logical device id and new status map</param>
        public GUILogicalDeviceStatusEventArgs(Dictionary<UInt64, FirmwareUploadStatus> status)
        {
            // Copies the caller's map so later changes to it do not alter what listeners see; a
            // null map throws here.
            m_status = new Dictionary<UInt64,FirmwareUploadStatus>(status);
        }
    }

    /// <summary>
    /// Class for holding the communication context state for event listeners.
    /// </summary>
    public class GUILogicalDeviceConnectionStatusEventArgs : EventArgs
    {
        /// <summary>
        /// key = Logical device Id
        /// value = device status for this update
        /// </summary>
        private Dictionary<UInt64, FirmwareUploadConnectionStatus> m_status;

        /// <summary>
        /// Logical device id to status
        /// </summary>
        public Dictionary<UInt64, FirmwareUploadConnectionStatus> Status { get { return m_status; } }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="logicalDeviceId">Logical device id</param>
        /// <param name="status">new status</param>
        public GUILogicalDeviceConnectionStatusEventArgs(UInt64 logicalDeviceId, FirmwareUploadConnectionStatus status)
        {
            // Same single-entry shape as the status event, keyed by logical device id.
            m_status = new Dictionary<UInt64, FirmwareUploadConnectionStatus>();
            m_status.Add(logicalDeviceId, status);
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="status">new status map</param>
        public GUILogicalDeviceConnectionStatusEventArgs(Dictionary<UInt64, FirmwareUploadConnectionStatus> status)
        {
            // Copies the map so the sender can keep reusing its own dictionary after raising the
            // event.
            m_status = new Dictionary<UInt64, FirmwareUploadConnectionStatus>(status);
        }
    }

}
