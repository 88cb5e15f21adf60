/*
 * Groups the physical devices that make up one logical device and tracks which expected model ids
 * have not been seen yet. The constructor records the expected model ids, cut to their lower 32
 * bits. When more than one is expected, it also starts a five-minute timer. AddDevice and
 * RemoveDevice keep the pending list and the Complete flag up to date, and AddDevice also copies
 * each accepted device into the lazily created LogicalDevice. If the timer fires first and someone
 * has subscribed, the LogicalDevice is marked partial and LogicalDeviceDiscoveredPartially is
 * raised. Dispose stops and releases the timer.
 */
using System;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Omneo.OcaHostInterface;
using System.Collections.Generic;
using System.Threading;
using System.Timers;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class PhysicalDeviceContainer : IDisposable
    {
        /// <summary>
        /// How long to wait for devices to be discovered before deciding the device can be called partially discovered.
        /// We set this to 5 minutes (300,000 ms).
        /// The wait ends early as soon as the last expected physical device is discovered.
        /// </summary>
        private const double m_expectedDiscoveryTimeIntervalInMilliseconds = 300000;

        #region "Event"
        /// <summary>
        /// Private backing delegate for LogicalDeviceDiscoveredPartially, changed only through the
        /// lock-free accessors below.
        /// </summary>
        event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscoveredPartiallyEvent;
        public event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscoveredPartially
        {
            // Builds the combined delegate from a snapshot, then swaps it in only if the field
            // still holds that snapshot. If another thread changed it meanwhile, it retries, so
            // concurrent subscriptions are never lost.
            add
            {
                EventHandler<LogicalDeviceDiscoveryEventArgs> oldHandler;
                EventHandler<LogicalDeviceDiscoveryEventArgs> assumedValue;
                EventHandler<LogicalDeviceDiscoveryEventArgs> newValue;

                oldHandler = LogicalDeviceDiscoveredPartiallyEvent;

                do {
                    assumedValue = oldHandler;
                    newValue = (EventHandler<LogicalDeviceDiscoveryEventArgs>)Delegate.Combine(assumedValue, value);
                    oldHandler = Interlocked.CompareExchange<EventHandler<LogicalDeviceDiscoveryEventArgs>>(
                    ref LogicalDeviceDiscoveredPartiallyEvent, newValue, assumedValue);
                } while (oldHandler != assumedValue);
            }

            // Same compare-and-retry loop using Delegate.Remove. Removing a handler that is not
            // subscribed leaves the list as it was and ends after one pass.
            remove
            {
                EventHandler<LogicalDeviceDiscoveryEventArgs> oldHandler;
                EventHandler<LogicalDeviceDiscoveryEventArgs> assumedValue;
                EventHandler<LogicalDeviceDiscoveryEventArgs> newValue;

                oldHandler = LogicalDeviceDiscoveredPartiallyEvent;

                do {
                    assumedValue = oldHandler;
                    newValue = (EventHandler<LogicalDeviceDiscoveryEventArgs>)Delegate.Remove(assumedValue, value);
                    oldHandler = Interlocked.CompareExchange<EventHandler<LogicalDeviceDiscoveryEventArgs>>(
                    ref this.LogicalDeviceDiscoveredPartiallyEvent, newValue, assumedValue);
                } while (oldHandler != assumedValue);
            }
        }
        #endregion

        #region "Members"
        ulong m_logicalDeviceId;
        LogicalDevice m_logicalDevice = null; // Lazy-initialization
        string m_serialNumber;
        string m_modelName;
        ulong m_leadingModelId;
        System.Timers.Timer m_expectedDeviceDiscoveryTimer;
        Dictionary<ulong, PhysicalDevice> m_physicalDevices;
        /// <summary>
        /// Model ids still awaited. It shrinks as matching devices arrive and grows again when a
        /// device is removed.
        /// </summary>
        List<ulong> m_undiscoveredModelIds;
        /// <summary>
        /// Fixed set of expected model ids, kept so RemoveDevice can tell whether a removed
        /// device's model should become pending again.
        /// </summary>
        List<ulong> m_expectedModelIds = new List<ulong>();
        /// <summary>
        /// Starts false, so a LogicalDevice created before any device is added is flagged as
        /// partially discovered.
        /// </summary>
        bool m_bComplete;
        bool m_disposed = false;
        #endregion

        #region "Properties"
        public ulong LogicalDeviceId
        {
            get
            {
                return m_logicalDeviceId;
            }
        }

        public Boolean Complete
        {
            get
            {
                return m_bComplete;
            }
        }


        #endregion

        #region "Constructor"
        public PhysicalDeviceContainer(ulong deviceId, string serialNumber, string modelName, ulong[] modelIds, ulong leadingModelId)
        {
            m_logicalDeviceId = deviceId;
            m_physicalDevices = new Dictionary<ulong, PhysicalDevice>();
            m_undiscoveredModelIds = new List<ulong>();
            m_serialNumber = serialNumber;
            m_modelName = modelName;
            m_leadingModelId = leadingModelId;

            if (modelIds != null)
            {
                foreach (ulong id in modelIds)
                {
                    // Only the lower 32 bits of each model id are used for lookup.
                    uint u32 = (uint)id;
                    // Duplicate ids are kept as separate entries. Each accepted device removes
                    // only one of them, so two devices of that model are needed before the
                    // container is complete.
                    m_undiscoveredModelIds.Add(u32);
                    m_expectedModelIds.Add(u32);
                }
            }

            // With zero or one expected model there is no timer, so the partial-discovery event
            // can never fire.
            if (m_undiscoveredModelIds.Count > 1)
            {
                m_expectedDeviceDiscoveryTimer = new System.Timers.Timer(m_expectedDiscoveryTimeIntervalInMilliseconds);
                m_expectedDeviceDiscoveryTimer.Elapsed += OnExpectedDeviceDiscoveryTimerElapsed;
                m_expectedDeviceDiscoveryTimer.Start();
            }
        }
        #endregion

        #region "Device"
        public bool AddDevice(PhysicalDevice device)
        {
            // Matches against the truncated ids. A device whose ModelId uses the upper 32 bits
            // never matches and goes to the else branch.
            if (m_undiscoveredModelIds.Contains(device.ModelId))
            {
                // A physical id that is already stored is ignored here, so it does not clear a
                // pending model a second time.
                if (!m_physicalDevices.ContainsKey(device.PhysicalDeviceId))
                {
                    m_physicalDevices.Add(device.PhysicalDeviceId, device);

                    /* Just as important to add this device also to the logical-device.
                     * We then know that this given physical-device has been discovered in our given daisy chain */
                    if (!this.LogicalDevice.PhysicalDevices.ContainsKey(device.PhysicalDeviceId))
                    {
                        this.LogicalDevice.PhysicalDevices.Add(device.PhysicalDeviceId, device);
                    }

                    m_undiscoveredModelIds.Remove(device.ModelId);
                }
            }
            else
            {
                /* A device whose model id is not pending just replaces any earlier entry */
                m_physicalDevices[device.PhysicalDeviceId] = device;
            }

            // Recomputed on every call. For example, with expected [A, B], adding A leaves [B] and
            // returns false, then adding B empties the list and returns true.
            m_bComplete = (0 == m_undiscoveredModelIds.Count);

            // Stopping the timer once complete keeps the partial-discovery event from firing
            // later.
            if (m_expectedDeviceDiscoveryTimer != null && m_expectedDeviceDiscoveryTimer.Enabled && m_bComplete)
            {
                m_expectedDeviceDiscoveryTimer.Stop();
            }

            // Reading LogicalDevice here creates it if needed, so every AddDevice call leaves a
            // LogicalDevice whose flag matches Complete.
            this.LogicalDevice.IsPartiallyDiscovered = !m_bComplete;

            return m_bComplete;
        }

        public bool RemoveDevice(ulong physicalDeviceId)
        {
            if (m_physicalDevices.ContainsKey(physicalDeviceId))
            {
                // The model id is read before the entry is removed, because it is needed
                // afterwards to restore the pending list.
                ulong removedDeviceModelId = m_physicalDevices[physicalDeviceId].ModelId;
                m_physicalDevices.Remove(physicalDeviceId);
                // An expected model id becomes pending again. The timer is not restarted here, so a stall
                // after this raises no new event.
                if (m_expectedModelIds.Contains(removedDeviceModelId))
                {
                    m_undiscoveredModelIds.Add(removedDeviceModelId);
                }
            }

            // RemoveDevice leaves LogicalDevice.PhysicalDevices and IsPartiallyDiscovered as they
            // are and only updates this container's own state.
            m_bComplete = (0 == m_undiscoveredModelIds.Count);

            return m_bComplete;
        }
        #endregion

        #region "Logical Device"
        public LogicalDevice LogicalDevice
        {
            get
            {
                if (m_logicalDevice == null)
                {
                    // Built once, using the completeness at the time of first access. After that,
                    // only AddDevice and the timer handler update its flag.
                    m_logicalDevice = new LogicalDevice(m_logicalDeviceId, m_serialNumber, m_modelName, m_leadingModelId, m_physicalDevices, !m_bComplete);
                }

                return m_logicalDevice;
            }
        } 
        #endregion

        #region "Dispose"
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The timer is released only on the Dispose() path. From the finalizer, disposing is false
        /// and only the flag is set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.m_disposed)
            {
                if (disposing)
                {
                    if (m_expectedDeviceDiscoveryTimer != null)
                    {
                        if (m_expectedDeviceDiscoveryTimer.Enabled)
                        {
                            m_expectedDeviceDiscoveryTimer.Stop();
                        }
                        m_expectedDeviceDiscoveryTimer.Dispose();
                        m_expectedDeviceDiscoveryTimer = null;
                    }
                }
            }
            m_disposed = true;
        }

        ~PhysicalDeviceContainer()
        {
            Dispose(false);
        }

        #endregion

        #region "Event-Handler"
        /// <summary>
        /// Runs on a thread-pool thread. Stop is called first because System.Timers.Timer repeats
        /// by default.
        /// </summary>
        void OnExpectedDeviceDiscoveryTimerElapsed(object sender, ElapsedEventArgs e)
        {
            m_expectedDeviceDiscoveryTimer.Stop();

            // With no subscriber, the LogicalDevice is not marked partial here at all.
            if (LogicalDeviceDiscoveredPartiallyEvent != null)
            {
                this.LogicalDevice.IsPartiallyDiscovered = true;
                LogicalDeviceDiscoveredPartiallyEvent(this, new LogicalDeviceDiscoveryEventArgs(true, this.LogicalDevice));
            }
        } 
        #endregion
    }
}
