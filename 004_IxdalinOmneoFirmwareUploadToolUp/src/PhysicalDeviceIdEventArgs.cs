/*
 * Event data carrying one 64-bit physical device id, which is set in the constructor and exposed
 * read-only through PhysicalDeviceId.
 */
using System;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class PhysicalDeviceIdEventArgs : EventArgs
    {
        /// <summary>
        /// Only the constructor assigns this, so it never changes afterwards.
        /// </summary>
        private ulong m_physicalDeviceId;
        public ulong PhysicalDeviceId
        {
            get
            {
                return m_physicalDeviceId;
            }
        }
        /// <summary>
        /// Constructor.
        /// </summary>
        public PhysicalDeviceIdEventArgs(ulong physicalDeviceId)
        {
            m_physicalDeviceId = physicalDeviceId;
        }
    }
}
