using System;
using System.Collections.Generic;
using System.Timers;
namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{    
    public class PhysicalDeviceContainer : IDisposable
    {
        private ulong m_logicalDeviceId;
        private LogicalDevice m_logicalDevice;
        private string m_serialNumber;
        private string m_modelName;
        private ulong m_leadingModelId;
        private Timer m_expectedDeviceDiscoveryTimer;
        private const double s_expectedDiscoveryTimeIntervalInMilliseconds = 300000;  // i.e. 5 mins = 5 * 60 * 1000 ms = 300000 ms

        private Dictionary<UInt64, PhysicalDevice> m_physicalDevices;
        private List<UInt64> m_undiscoveredModelIds;
        private List<UInt64> m_expectedModelIds = new List<UInt64>();

        // This flag is set if all of the expected physical devices have been discovered.
        private bool m_bComplete;

        public event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscoveredPartially;

        public UInt64 LogicalDeviceId
        {
            get
            {
                return m_logicalDeviceId;
            }
        }

        public bool Complete
        {
            get
            {
                return m_bComplete;
            }
        }
        
        public PhysicalDeviceContainer (UInt64 deviceId, String serialNumber, String modelName, UInt64[] modelIds, UInt64 leadingModelId)
        {
            m_logicalDeviceId = deviceId;
            m_physicalDevices = new Dictionary<ulong, PhysicalDevice>();

            m_undiscoveredModelIds = new List<ulong>();
            m_serialNumber = serialNumber;
            m_modelName = modelName;
            m_leadingModelId = leadingModelId;

            if (null != modelIds)
            {
                // The loop variable is UInt32, so each UInt64 model id is cast down on the way in;
                // ids above UInt32.MaxValue lose their high bits and then never match a discovered
                // device's ModelId.
                foreach (UInt32 devModelId in modelIds)
                {
                    m_undiscoveredModelIds.Add(devModelId);
                    m_expectedModelIds.Add(devModelId);
                }
            }

            // if any expected device are being utilized, setup the timer that will raise an event if
            // one or more devices are not discovered in a timely manner.
            if (m_undiscoveredModelIds.Count > 1)
            {
                m_expectedDeviceDiscoveryTimer = new Timer(s_expectedDiscoveryTimeIntervalInMilliseconds);
                m_expectedDeviceDiscoveryTimer.Elapsed += new ElapsedEventHandler(OnExpectedDeviceDiscoveryTimerElapsed);
                m_expectedDeviceDiscoveryTimer.Start();
            }
        }

        public bool AddDevice(PhysicalDevice device)
        {
            if (null == device)
                throw new ArgumentNullException("device");
            
            if (m_undiscoveredModelIds.Contains(device.ModelId))
            {
                // Verify that this Physical Device is not already present in the Logical Device context
                if (!m_physicalDevices.ContainsKey(device.PhysicalDeviceId))
                {
                    m_physicalDevices.Add(device.PhysicalDeviceId, device);
                    // The LogicalDevice getter is called here, so the first added device creates
                    // the logical device; it is built from m_physicalDevices, so this check skips
                    // an id that is already present through that dictionary.
                    if (!LogicalDevice.PhysicalDevices.ContainsKey(device.PhysicalDeviceId))
                    {
                        LogicalDevice.PhysicalDevices.Add(device.PhysicalDeviceId, device);
                    }
                    // Removes one occurrence only, so a model id listed twice needs two distinct
                    // physical devices before the container is complete.
                    m_undiscoveredModelIds.Remove(device.ModelId);
                }
            }
            else
            {
                // if we haven't discovered this device yet either because its a newly discovered ModelId (like Dracarys)
                // or the physical device has changed its ModelId on a software upgrade (like FloatThePatch) then add
                // the new device's ModelId to the physical devices.  

                m_physicalDevices[device.PhysicalDeviceId] = device;
            }

            // If we've discovered all expected physical devices, set the flag indicating this container is complete.
            // Also, if we've discovered all expected devices, turn off the discovery timer.
            m_bComplete = (m_undiscoveredModelIds.Count == 0);
            if (null != m_expectedDeviceDiscoveryTimer && m_expectedDeviceDiscoveryTimer.Enabled && m_bComplete)
            {
                m_expectedDeviceDiscoveryTimer.Stop();
            }

            // Runs on every add, so a container that becomes complete clears the partial flag even
            // after the timer has set it.
            LogicalDevice.IsPartiallyDiscovered = !m_bComplete;

            return m_bComplete;
        }

        public bool RemoveDevice(UInt64 physicalDeviceId)
        {
            if (m_physicalDevices.ContainsKey(physicalDeviceId))
            {
                UInt64 ModelId = m_physicalDevices[physicalDeviceId].ModelId;
                m_physicalDevices.Remove(physicalDeviceId);
                // An expected model id goes back on the undiscovered list, but the stopped timer is not
                // restarted and the logical device's partial flag is not updated here.
                if (m_expectedModelIds.Contains(ModelId))
                {
                    m_undiscoveredModelIds.Add(ModelId);
                }
            }
            // Recomputed even when the id was unknown, so removing an absent device just reports
            // the current state.
            m_bComplete = (m_undiscoveredModelIds.Count == 0);

            return m_bComplete;
        }

        public LogicalDevice LogicalDevice
        {
            get
            {
                if (null == m_logicalDevice)
                {
                    // !m_bComplete is the partial flag at creation time; after that it is changed
                    // only through IsPartiallyDiscovered.
                    m_logicalDevice = new LogicalDevice(m_logicalDeviceId, m_serialNumber, m_modelName, m_leadingModelId, m_physicalDevices, !m_bComplete);
                }
                return m_logicalDevice;
            }
        }


        #region dispose
        private bool m_disposed;

        //Implement IDisposable.
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!m_disposed)
            {
                if (disposing && null != m_expectedDeviceDiscoveryTimer)
                {
                    if (m_expectedDeviceDiscoveryTimer.Enabled)
                    {
                        m_expectedDeviceDiscoveryTimer.Stop();
                    }
                    m_expectedDeviceDiscoveryTimer.Dispose();
                    m_expectedDeviceDiscoveryTimer = null;
                }
                m_disposed = true;
            }
        }

        ~PhysicalDeviceContainer()
        {
            Dispose(false);
        }
        #endregion

        #region private methods
        /// <summary>
        /// Runs on a thread-pool thread from System.Timers.Timer, concurrently with AddDevice and
        /// RemoveDevice.
        /// </summary>
        private void OnExpectedDeviceDiscoveryTimerElapsed(object sender, ElapsedEventArgs e)
        {
            // turn off the timer so it does not fire again
            m_expectedDeviceDiscoveryTimer.Stop();

            // if one or more physical devices have not been discovered within the window of time expected, raise the event
            // to the interested party indicating that this logical device should be allowed for an upload.
            if (null != LogicalDeviceDiscoveredPartially) 
            {
                LogicalDevice.IsPartiallyDiscovered = true;
                LogicalDeviceDiscoveredPartially(this, new LogicalDeviceDiscoveryEventArgs(true, LogicalDevice));
            }
        }
        #endregion
    }
}
