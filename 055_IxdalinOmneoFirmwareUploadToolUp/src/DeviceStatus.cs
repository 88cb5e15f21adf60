/*
 * Tracks firmware-upload status and progress for logical devices and their physical devices, and
 * turns changes into batched GUI events on a background thread. Callers register devices with
 * AddLogicalDevice, then report component status directly and component progress through a queue.
 * A thread started by Initialize wakes once per interval, drains the queue, reads and clears each
 * logical device's change flags, and raises status, connection, progress, physical start/finish
 * and upload-in-progress events. The nested LogicalDeviceStatus holds per-component state and
 * derives per-physical-device and overall status. Where locks nest, the queue lock comes before
 * the logical-device lock, which comes before the physical-device lock, and Teardown must be
 * called to stop the thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Shared status store between the upload code, which writes component status and progress, and
    /// the GUI, which receives events raised on the background thread. Handlers therefore run on
    /// that thread, not on the caller's thread.
    /// </summary>
    public class DeviceStatus
    {
        /// <summary>
        /// Guards m_logicalDeviceStatus. The event thread takes it while holding the queue lock.
        /// AddLogicalDevice and the event thread take it before m_physicalDeviceStatusLocker.
        /// </summary>
        private object m_logicalDeviceStatusLocker = new object();
        private object m_physicalDeviceStatusLocker = new object();
        /// <summary>
        /// Keyed by logical device id. Entries are added by AddLogicalDevice and read by the
        /// queries, the setters and the event thread.
        /// </summary>
        private Dictionary<ulong, LogicalDeviceStatus> m_logicalDeviceStatus;
        /// <summary>
        /// Last status the event thread saw for each physical device id. It is compared with the
        /// freshly derived status to detect moves into or out of uploading, which drive the start
        /// and finished events. It is keyed by physical id only, so one entry serves every logical
        /// device that lists that id.
        /// </summary>
        private Dictionary<ulong, FirmwareUploadStatus> m_physicalDeviceStatus;

        /// <summary>
        /// Loop flag of the event thread. It is set true when the thread starts and cleared by
        /// Teardown.
        /// </summary>
        private bool m_bEventGeneratorRunning;
        private Thread m_eventGeneratorThread;
        /// <summary>
        /// Milliseconds. It is both the sleep between event passes and how long Teardown waits for
        /// the thread to exit.
        /// </summary>
        private const int EVENT_GENERATOR_INTERVAL = 1000;
        /// <summary>
        /// Count of logical devices found uploading in the previous pass. Only the event thread
        /// writes it, and it compares the value with the new count to decide whether to raise
        /// UploadInProgress.
        /// </summary>
        private int m_devicesUploading;

        /// <summary>
        /// Progress reports wait here until the event thread applies them, so SetComponentProgress
        /// locks only the queue itself, not the device tables. The queue object serves as its own
        /// lock.
        /// </summary>
        Queue<ComponentProgress> m_componentProgressQueue;

        public event EventHandler<GUIComponentProgressEventArgs> ComponentUploadProgress;
        public event EventHandler<GUIComponentStatusEventArgs> ComponentUploadStatus;
        public event EventHandler<GUILogicalDeviceProgressEventArgs> LogicalDeviceUploadProgress;
        public event EventHandler<GUILogicalDeviceStatusEventArgs> LogicalDeviceUploadStatus;
        public event EventHandler<GUILogicalDeviceConnectionStatusEventArgs> LogicalDeviceConnectionStatus;
        public event EventHandler<PhysicalDeviceIdEventArgs> PhysicalDeviceUploadStart;
        public event EventHandler<PhysicalDeviceIdEventArgs> PhysicalDeviceUploadFinished;
        public event EventHandler<BooleanEventArgs> UploadInProgress;

        /// <summary>
        /// Creates empty tables only. No events are produced until Initialize starts the thread.
        /// </summary>
        public DeviceStatus()
        {
            m_logicalDeviceStatus = new Dictionary<ulong, LogicalDeviceStatus>();
            m_physicalDeviceStatus = new Dictionary<ulong, FirmwareUploadStatus>();
            m_componentProgressQueue = new Queue<ComponentProgress>();
        }

        /// <summary>
        /// Starts the background thread that drains queued progress and raises all GUI events.
        /// Teardown is the matching call that stops it.
        /// </summary>
        public void Initialize()
        {
            m_eventGeneratorThread = new Thread(EventGenerator);
            m_eventGeneratorThread.Name = "EventGenerator";
            m_eventGeneratorThread.Start();
        }

        /// <summary>
        /// Clears the loop flag and waits up to one interval. The loop sleeps a full interval
        /// between passes, so the wait can time out, and then the thread is aborted. Nulling the
        /// field makes a second call do nothing.
        /// </summary>
        public void Teardown()
        {
            if (m_eventGeneratorThread != null)
            {
                m_bEventGeneratorRunning = false;
                if (!m_eventGeneratorThread.Join(EVENT_GENERATOR_INTERVAL))
                {
                    m_eventGeneratorThread.Abort();
                }

                m_eventGeneratorThread = null;
            }
        }

        /// <summary>
        /// Returns the overall status of a logical device, or IDLE for an unknown id. An
        /// unregistered device therefore reads the same as a registered one with all components
        /// idle.
        /// </summary>
        public FirmwareUploadStatus GetLogicalDeviceStatus(ulong logicalDeviceId)
        {
            FirmwareUploadStatus status = FirmwareUploadStatus.IDLE;
            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                {
                    status = m_logicalDeviceStatus[logicalDeviceId].Status;
                }
            }
            return status;
        }

        /// <summary>
        /// Returns the overall progress last derived by Calculate, or 0 for an unknown id. The
        /// value is the whole-number average over non-idle components.
        /// </summary>
        public double GetLogicalDeviceProgress(ulong logicalDeviceId)
        {
            double progress = 0;
            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                {
                    progress = m_logicalDeviceStatus[logicalDeviceId].Progress;
                }
            }
            return progress;
        }

        /// <summary>
        /// Registers a logical device and its physical devices. A logical id that is already
        /// present keeps its existing status object, including its component states.
        /// </summary>
        public void AddLogicalDevice(LogicalDevice logicalDevice)
        {
            if (logicalDevice == null)
            {
                throw new ArgumentNullException("logicalDevice");
            }

            lock (m_logicalDeviceStatusLocker)
            {
                if (!m_logicalDeviceStatus.ContainsKey(logicalDevice.LogicalDeviceId))
                {
                    m_logicalDeviceStatus.Add(logicalDevice.LogicalDeviceId, new LogicalDeviceStatus(logicalDevice));
                }

                lock (m_physicalDeviceStatusLocker)
                {
                    // Add physical devices
                    foreach (PhysicalDevice physDevice in logicalDevice.PhysicalDevices.Values)
                    {
                        // A physical id new to this class starts as IDLE, matching the all-idle
                        // state of a fresh LogicalDeviceStatus.
                        if (!m_physicalDeviceStatus.ContainsKey(physDevice.PhysicalDeviceId))
                        {
                            m_physicalDeviceStatus.Add(physDevice.PhysicalDeviceId, FirmwareUploadStatus.IDLE);
                        }
                        else
                        {
                            // For a physical id already known, its current connection status is
                            // pushed into the logical entry. Because the status passed is IDLE,
                            // components that are WAITING, ACTIVE, PASS or FAILED are skipped
                            // inside SetOverallStatus, so the call chiefly carries the connection
                            // status.
                            m_logicalDeviceStatus[logicalDevice.LogicalDeviceId].SetOverallStatus(physDevice.PhysicalDeviceId, physDevice.DeviceConnectionStatus, FirmwareUploadStatus.IDLE);
                        }
                    }
                }
            }
        }

        public void RemoveLogicalDevice(ulong logicalDeviceId)
        {
            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                {
                    lock (m_physicalDeviceStatusLocker)
                    {
                        foreach (ulong physDeviceId in m_logicalDeviceStatus[logicalDeviceId].ComponentStatus.Keys)
                        {
                            m_physicalDeviceStatus.ContainsKey(physDeviceId);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies a component status at once, under the logical lock, so the overall and
        /// per-physical statuses are recalculated immediately. The event thread sees the change
        /// flag on its next pass. Unknown logical ids are ignored.
        /// </summary>
        public void SetComponentStatus(ulong logicalDeviceId, ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status)
        {
            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                {
                    m_logicalDeviceStatus[logicalDeviceId].SetComponentStatus(physicalDeviceId, component, status);
                }
            }
        }

        /// <summary>
        /// Queues the report instead of applying it. The event thread applies queued reports at the
        /// start of its next pass, before reading change flags, so they show up in that same pass's
        /// events. Reports for unregistered logical ids are dropped at dequeue.
        /// </summary>
        public void SetComponentProgress(ulong logicalDeviceId, ulong physicalDeviceId, OmneoComponent component, double progress)
        {
            lock (m_componentProgressQueue)
            {
                m_componentProgressQueue.Enqueue(new ComponentProgress(logicalDeviceId, physicalDeviceId, component, progress));
            }
        }

        /// <summary>
        /// Value from the most recent event pass, read without a lock. It stays 0 until the thread
        /// has run.
        /// </summary>
        public int DevicesUploading
        {
            get { return m_devicesUploading; }
        }

        /// <summary>
        /// True only when the logical device is registered and its overall status is WAITING or
        /// ACTIVE.
        /// </summary>
        public bool IsLogicalDeviceBusyUploading(ulong logicalDeviceId)
        {
            bool uploading = false;

            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId) && IsStateUploading(m_logicalDeviceStatus[logicalDeviceId].Status))
                {
                    uploading = true;
                }
            }

            return uploading;
        }

        /// <summary>
        /// Body of the background thread. Each pass applies queued progress, snapshots the logical
        /// ids, then for each device gathers changes under locks and raises events with no lock
        /// held, and finally signals upload start or stop.
        /// </summary>
        private void EventGenerator()
        {
            // Set the event generator flag so that we don't have 
            // to abort the thread during shutdown
            m_bEventGeneratorRunning = true;

            while (m_bEventGeneratorRunning)
            {
                try
                {
                    // The queue lock is held while the logical lock is taken for each item.
                    // Producers in SetComponentProgress, which take only the queue lock, wait just
                    // while the queue drains.
                    lock (m_componentProgressQueue)
                    {
                        while (m_componentProgressQueue.Count > 0)
                        {
                            // Process all component progress
                            lock (m_logicalDeviceStatusLocker)
                            {
                                // Dequeued while both locks are held. A report whose logical id is
                                // not registered is discarded, not re-queued.
                                ComponentProgress progress = m_componentProgressQueue.Dequeue();
                                if (m_logicalDeviceStatus.ContainsKey(progress.LogicalDeviceId))
                                {
                                    m_logicalDeviceStatus[progress.LogicalDeviceId].SetComponentProgress(progress.PhysicalDeviceId, progress.Component, progress.Progress);
                                }
                            }
                        }

                    }

                    int uploadingDevices = 0;
                    List<ulong> logicalDevices;

                    lock (m_logicalDeviceStatusLocker)
                    {
                        // Snapshot of the ids, so the loop can release the lock and raise events
                        // without the dictionary changing under the enumeration. A device added
                        // after the snapshot is handled in the next pass.
                        logicalDevices = new List<ulong>(m_logicalDeviceStatus.Keys);
                    }

                    foreach (ulong logicalDeviceId in logicalDevices)
                    {
                        // Fresh lists for each logical device. Every event raised below therefore
                        // describes one logical device and its own physical devices.
                        Dictionary<ulong, FirmwareUploadStatus> logicalDeviceStatusList = new Dictionary<ulong, FirmwareUploadStatus>();
                        Dictionary<ulong, FirmwareUploadConnectionStatus> connectionStatusList = new Dictionary<ulong, FirmwareUploadConnectionStatus>();
                        Dictionary<ulong, double> logicalDeviceProgressList = new Dictionary<ulong, double>();
                        Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> componentStatusList =
                            new Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>>();
                        Dictionary<ulong, Dictionary<OmneoComponent, double>> componentProgressList =
                            new Dictionary<ulong, Dictionary<OmneoComponent, double>>();

                        // The lock is released between sections, so each section re-checks that
                        // the id is still registered before touching its entry.
                        bool logicalDeviceFound = true;
                        lock (m_logicalDeviceStatusLocker)
                        {
                            if (!m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                            {
                                logicalDeviceFound = false;
                            }
                        }

                        if (logicalDeviceFound)
                        {
                            bool bStatusChanged = false;
                            bool bConnectionStatusChanged = false;
                            FirmwareUploadStatus logicalDeviceStatus = FirmwareUploadStatus.IDLE;
                            FirmwareUploadConnectionStatus connectionStatus = FirmwareUploadConnectionStatus.NONE;
                            List<ulong> physicalDeviceIds = null;

                            // Reads the values and clears the flags in one lock section. A change
                            // made by another thread after this point sets the flag again and is
                            // reported in the next pass, not lost.
                            lock (m_logicalDeviceStatusLocker)
                            {
                                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                                {
                                    if (IsStateUploading(m_logicalDeviceStatus[logicalDeviceId].Status))
                                    {
                                        // Counts toward the UploadInProgress decision made after
                                        // all devices are processed.
                                        uploadingDevices++;
                                    }

                                    bStatusChanged = m_logicalDeviceStatus[logicalDeviceId].StatusChanged;
                                    bConnectionStatusChanged = m_logicalDeviceStatus[logicalDeviceId].ConnectionStatusChanged;
                                    logicalDeviceStatus = m_logicalDeviceStatus[logicalDeviceId].Status;
                                    connectionStatus = m_logicalDeviceStatus[logicalDeviceId].ConnectionStatus;
                                    // Copies the physical ids, because the loop below releases and
                                    // retakes the lock for each physical device.
                                    physicalDeviceIds = new List<ulong>(m_logicalDeviceStatus[logicalDeviceId].ComponentStatus.Keys);

                                    if (bStatusChanged)
                                    {
                                        m_logicalDeviceStatus[logicalDeviceId].ResetStatusChanged();
                                    }
                                    if (bConnectionStatusChanged)
                                    {
                                        m_logicalDeviceStatus[logicalDeviceId].ResetConnectionStatusChanged();
                                    }
                                }
                            }

                            // Component status and physical transitions are gathered only when the
                            // status or connection flag was set. Progress-only changes skip this
                            // block.
                            if (bStatusChanged || bConnectionStatusChanged)
                            {
                                if (bStatusChanged)
                                {
                                    logicalDeviceStatusList.Add(logicalDeviceId, logicalDeviceStatus);
                                }
                                if (bConnectionStatusChanged)
                                {
                                    connectionStatusList.Add(logicalDeviceId, connectionStatus);
                                }

                                foreach (ulong physicalDeviceId in physicalDeviceIds)
                                {
                                    if (!componentStatusList.ContainsKey(physicalDeviceId))
                                    {
                                        Dictionary<OmneoComponent, FirmwareUploadStatus> componentStatuses = new Dictionary<OmneoComponent, FirmwareUploadStatus>();
                                        componentStatusList.Add(physicalDeviceId, componentStatuses);
                                    }

                                    bool bStartUpload = false;
                                    bool bFinishedUpload = false;
                                    lock (m_logicalDeviceStatusLocker)
                                    {
                                        lock (m_physicalDeviceStatusLocker)
                                        {
                                            // Worked example: stored IDLE and new ACTIVE means
                                            // upload started. Stored ACTIVE and new PASS means
                                            // finished. Stored WAITING and new ACTIVE are both
                                            // uploading, so no event fires, but the stored value
                                            // is still updated.
                                            if (m_physicalDeviceStatus.ContainsKey(physicalDeviceId) && m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                                            {
                                                FirmwareUploadStatus physDevNewStatus = m_logicalDeviceStatus[logicalDeviceId].GetPhysicalDeviceStatus(physicalDeviceId);
                                                if (m_physicalDeviceStatus[physicalDeviceId] != physDevNewStatus)
                                                {
                                                    if (IsStateUploading(physDevNewStatus) && !IsStateUploading(m_physicalDeviceStatus[physicalDeviceId]))
                                                    {
                                                        // Upload started
                                                        bStartUpload = true;
                                                    }
                                                    else if (!IsStateUploading(physDevNewStatus) && IsStateUploading(m_physicalDeviceStatus[physicalDeviceId]))
                                                    {
                                                        // Upload finished
                                                        bFinishedUpload = true;
                                                    }

                                                    // Storing the new value here means a transition is
                                                    // reported once per physical id, even if another
                                                    // logical device lists the same id.
                                                    m_physicalDeviceStatus[physicalDeviceId] = physDevNewStatus;
                                                }
                                            }
                                        }
                                    }

                                    // Raised after both locks are released, so other threads
                                    // updating status are not held up while handlers run.
                                    if (bStartUpload && PhysicalDeviceUploadStart != null)
                                    {
                                        PhysicalDeviceUploadStart(this, new PhysicalDeviceIdEventArgs(physicalDeviceId));
                                    }

                                    if (bFinishedUpload && PhysicalDeviceUploadFinished != null)
                                    {
                                        PhysicalDeviceUploadFinished(this, new PhysicalDeviceIdEventArgs(physicalDeviceId));
                                    }

                                    // Get component status for physical device
                                    lock (m_logicalDeviceStatusLocker)
                                    {
                                        if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                                        {
                                            // Copies every component's current status for this
                                            // physical device, changed or not, so the event
                                            // carries its full component state.
                                            foreach (OmneoComponent component in m_logicalDeviceStatus[logicalDeviceId].ComponentStatus[physicalDeviceId].Keys)
                                            {
                                                if (!componentStatusList[physicalDeviceId].ContainsKey(component))
                                                {
                                                    componentStatusList[physicalDeviceId].Add(component, m_logicalDeviceStatus[logicalDeviceId].ComponentStatus[physicalDeviceId][component]);
                                                }
                                                else
                                                {
                                                    componentStatusList[physicalDeviceId][component] = m_logicalDeviceStatus[logicalDeviceId].ComponentStatus[physicalDeviceId][component];
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // Progress is reported independently of status. When the progress flag
                            // is set, it is cleared, and the overall value plus every component's
                            // progress for all physical devices are copied.
                            lock (m_logicalDeviceStatusLocker)
                            {
                                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId) && m_logicalDeviceStatus[logicalDeviceId].ProgressChanged)
                                {
                                    m_logicalDeviceStatus[logicalDeviceId].ResetProgressChanged();
                                    logicalDeviceProgressList.Add(logicalDeviceId, m_logicalDeviceStatus[logicalDeviceId].Progress);

                                    List<ulong> physDeviceIds = new List<ulong>(m_logicalDeviceStatus[logicalDeviceId].ComponentStatus.Keys);
                                    foreach (ulong physDeviceId in physDeviceIds)
                                    {
                                        if (!componentProgressList.ContainsKey(physDeviceId))
                                        {
                                            Dictionary<OmneoComponent, double> componentProgress = new Dictionary<OmneoComponent, double>();
                                            componentProgressList.Add(physDeviceId, componentProgress);
                                        }

                                        // The component keys come from the progress table. The
                                        // constructor builds it with the same keys as the status
                                        // table.
                                        List<OmneoComponent> components = new List<OmneoComponent>(m_logicalDeviceStatus[logicalDeviceId].ComponentProgress[physDeviceId].Keys);
                                        foreach (OmneoComponent component in components)
                                        {
                                            if (!componentProgressList[physDeviceId].ContainsKey(component))
                                            {
                                                componentProgressList[physDeviceId].Add(component, m_logicalDeviceStatus[logicalDeviceId].ComponentProgress[physDeviceId][component]);
                                            }
                                            else
                                            {
                                                componentProgressList[physDeviceId][component] = m_logicalDeviceStatus[logicalDeviceId].ComponentProgress[physDeviceId][component];
                                            }
                                        }
                                    }
                                }
                            }

                            // Generate events based on any changes
                            if (logicalDeviceStatusList.Keys.Count > 0)
                            {
                                if (LogicalDeviceUploadStatus != null)
                                {
                                    LogicalDeviceUploadStatus(this, new GUILogicalDeviceStatusEventArgs(logicalDeviceStatusList));
                                }
                            }
                            if (connectionStatusList.Keys.Count > 0)
                            {
                                if (LogicalDeviceConnectionStatus != null)
                                {
                                    LogicalDeviceConnectionStatus(this, new GUILogicalDeviceConnectionStatusEventArgs(connectionStatusList));
                                }
                            }
                            if (logicalDeviceProgressList.Keys.Count > 0)
                            {
                                if (LogicalDeviceUploadProgress != null)
                                {
                                    LogicalDeviceUploadProgress(this, new GUILogicalDeviceProgressEventArgs(logicalDeviceProgressList));
                                }
                            }
                            if (componentStatusList.Keys.Count > 0)
                            {
                                if (ComponentUploadStatus != null)
                                {
                                    ComponentUploadStatus(this, new GUIComponentStatusEventArgs(componentStatusList));
                                }
                            }
                            if (componentProgressList.Keys.Count > 0)
                            {
                                if (ComponentUploadProgress != null)
                                {
                                    ComponentUploadProgress(this, new GUIComponentProgressEventArgs(componentProgressList));
                                }
                            }
                        }
                    }

                    // Edge-triggered: for example, a count moving from 0 to 2 fires true, 2 to 1
                    // fires nothing, and 1 to 0 fires false.
                    if ((m_devicesUploading == 0 && uploadingDevices > 0) ||
                        (uploadingDevices == 0 && m_devicesUploading > 0))
                    {
                        // Signal to the GUI that devices are starting to 
                        // or stopping to upload
                        if (UploadInProgress != null)
                        {
                            UploadInProgress(this, new BooleanEventArgs(uploadingDevices > 0));
                        }
                    }

                    // Reached only when the pass completes. An exception earlier in the pass
                    // leaves the previous count in place.
                    m_devicesUploading = uploadingDevices;
                }
                catch (InvalidOperationException ioe)
                {
                    // Only InvalidOperationException is caught. It is logged, and the loop carries
                    // on with the next pass. Other exception types are not caught here.
                    OcfHostInterface.LogError("Exception in generating GUI events {0} {1} {2} {3}", ioe.Message, ioe.StackTrace, ioe.Source, ioe.InnerException);
                }

                // The sleep follows every pass, including one that threw. The loop flag is checked
                // only after it, so stopping can take up to one interval.
                Thread.Sleep(EVENT_GENERATOR_INTERVAL);
            }
        }

        /// <summary>
        /// WAITING and ACTIVE count as uploading. Every other status does not.
        /// </summary>
        private bool IsStateUploading(FirmwareUploadStatus status)
        {
            if (status == FirmwareUploadStatus.WAITING || status == FirmwareUploadStatus.ACTIVE)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Per-logical-device state: the status and progress of each component of each physical
        /// device, a status derived for each physical device, the overall status, progress and
        /// connection status, and three change flags consumed by the event thread.
        /// </summary>
        private class LogicalDeviceStatus
        {
            private FirmwareUploadStatus m_logicalDeviceStatus;
            private FirmwareUploadConnectionStatus m_logicalDeviceConnectionStatus;
            private double m_logicalDeviceProgress;

            /// <summary>
            /// Physical device status derived by Calculate, not set directly by callers.
            /// </summary>
            private Dictionary<ulong, FirmwareUploadStatus> m_physicalDeviceStatus;
            private object m_physicalDeviceStatusLocker;
            /// <summary>
            /// Last connection status reported for each physical device. Calculate folds these into
            /// the overall connection status.
            /// </summary>
            private Dictionary<ulong, FirmwareUploadConnectionStatus> m_deviceConnectionStatus;
            private object m_deviceConnectionStatusLocker;
            private Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> m_componentStatus;
            private object m_componentStatusLocker;
            private Dictionary<ulong, Dictionary<OmneoComponent, double>> m_componentProgress;
            private object m_componentProgressLocker;

            /// <summary>
            /// Each flag is set when the matching value changes and is cleared only by its Reset
            /// method, which the event thread calls after reading.
            /// </summary>
            private bool m_bStatusChanged;
            private bool m_bConnectionStatusChanged;
            private bool m_bProgressChanged;

            public FirmwareUploadStatus Status
            {
                get { return m_logicalDeviceStatus; }
            }

            public FirmwareUploadConnectionStatus ConnectionStatus
            {
                get { return m_logicalDeviceConnectionStatus; }
            }

            public double Progress
            {
                get { return m_logicalDeviceProgress; }
            }

            /// <summary>
            /// Returns the live dictionary, not a copy. DeviceStatus reads it under its
            /// logical-device lock.
            /// </summary>
            public Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> ComponentStatus
            {
                get { return m_componentStatus; }
            }

            public Dictionary<ulong, Dictionary<OmneoComponent, double>> ComponentProgress
            {
                get { return m_componentProgress; }
            }

            public bool StatusChanged
            {
                get { return m_bStatusChanged; }
            }

            public bool ConnectionStatusChanged
            {
                get { return m_bConnectionStatusChanged; }
            }

            public bool ProgressChanged
            {
                get { return m_bProgressChanged; }
            }

            /// <summary>
            /// Builds one entry per physical device, with one IDLE status and 0 progress per
            /// distinct component taken from the device's version list. A component listed twice
            /// appears once, and a device with no version list gets no components.
            /// </summary>
            public LogicalDeviceStatus(LogicalDevice logicalDevice)
            {
                m_physicalDeviceStatusLocker = new object();
                m_deviceConnectionStatusLocker = new object();
                m_componentStatusLocker = new object();
                m_componentProgressLocker = new object();
                m_physicalDeviceStatus = new Dictionary<ulong, FirmwareUploadStatus>();
                m_deviceConnectionStatus = new Dictionary<ulong, FirmwareUploadConnectionStatus>();
                m_componentStatus = new Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>>();
                m_componentProgress = new Dictionary<ulong, Dictionary<OmneoComponent, double>>();

                // Starting point for the overall connection status. The physical devices examined
                // below can override it.
                m_logicalDeviceConnectionStatus = logicalDevice.IsPartiallyDiscovered ? FirmwareUploadConnectionStatus.DISCOVERED : FirmwareUploadConnectionStatus.NONE;

                foreach (PhysicalDevice device in logicalDevice.PhysicalDevices.Values)
                {
                    Dictionary<OmneoComponent, FirmwareUploadStatus> components = new Dictionary<OmneoComponent, FirmwareUploadStatus>();
                    Dictionary<OmneoComponent, double> progress = new Dictionary<OmneoComponent, double>();

                    // Get all components for physical device
                    if (device.Versions != null)
                    {
                        foreach (OcaVersion version in device.Versions)
                        {
                            if (!components.ContainsKey((OmneoComponent)version.Component))
                            {
                                components.Add((OmneoComponent)version.Component, FirmwareUploadStatus.IDLE);
                                progress.Add((OmneoComponent)version.Component, 0);
                            }
                        }
                    }

                    // Physical status starts as IDLE without calling Calculate. That matches its
                    // components, which are all IDLE.
                    lock (m_physicalDeviceStatusLocker)
                    {
                        m_physicalDeviceStatus.Add(device.PhysicalDeviceId, FirmwareUploadStatus.IDLE);
                    }
                    lock (m_deviceConnectionStatusLocker)
                    {
                        m_deviceConnectionStatus.Add(device.PhysicalDeviceId, device.DeviceConnectionStatus);
                    }
                    lock (m_componentStatusLocker)
                    {
                        m_componentStatus.Add(device.PhysicalDeviceId, components);
                    }
                    lock (m_componentProgressLocker)
                    {
                        m_componentProgress.Add(device.PhysicalDeviceId, progress);
                    }

                    // PARTIAL from any physical device wins, and NOT_DISCOVERED applies only while
                    // no earlier device was PARTIAL. Example: devices NOT_DISCOVERED then PARTIAL
                    // give PARTIAL, and PARTIAL then NOT_DISCOVERED stay PARTIAL.
                    if (FirmwareUploadConnectionStatus.PARTIAL == device.DeviceConnectionStatus)
                    {
                        m_logicalDeviceConnectionStatus = FirmwareUploadConnectionStatus.PARTIAL;
                    }
                    else if (FirmwareUploadConnectionStatus.NOT_DISCOVERED == device.DeviceConnectionStatus && FirmwareUploadConnectionStatus.PARTIAL != m_logicalDeviceConnectionStatus)
                    {
                        m_logicalDeviceConnectionStatus = FirmwareUploadConnectionStatus.NOT_DISCOVERED;
                    }
                }

                // Overall status starts as IDLE. Progress keeps its default of 0.
                m_logicalDeviceStatus = FirmwareUploadStatus.IDLE;
            }

            public void ResetStatusChanged()
            {
                m_bStatusChanged = false;
            }

            public void ResetConnectionStatusChanged()
            {
                m_bConnectionStatusChanged = false;
            }

            public void ResetProgressChanged()
            {
                m_bProgressChanged = false;
            }

            /// <summary>
            /// Applies one status to every component of a physical device and records its
            /// connection status. An unknown physical id changes neither.
            /// </summary>
            public void SetOverallStatus(ulong physicalDeviceId, FirmwareUploadConnectionStatus connectionStatus, FirmwareUploadStatus status)
            {
                lock (m_componentStatusLocker)
                {
                    if (m_componentStatus.ContainsKey(physicalDeviceId))
                    {
                        // The keys are copied first because the loop writes into the same
                        // dictionary.
                        List<OmneoComponent> components = new List<OmneoComponent>();
                        foreach (OmneoComponent comp in m_componentStatus[physicalDeviceId].Keys)
                        {
                            components.Add(comp);
                        }

                        foreach (OmneoComponent comp in components)
                        {
                            OmneoComponent component = comp;
                            // When MCU exists, PRIMARY_APP and PRIMARY_LOADER entries are
                            // redirected to MCU. Example: with components MCU and PRIMARY_APP,
                            // both iterations target the MCU entry.
                            if (comp == OmneoComponent.PRIMARY_APP || comp == OmneoComponent.PRIMARY_LOADER)
                            {
                                if (m_componentStatus[physicalDeviceId].ContainsKey(OmneoComponent.MCU))
                                {
                                    component = OmneoComponent.MCU;
                                }
                            }

                            if (m_componentStatus[physicalDeviceId].ContainsKey(component) && m_componentStatus[physicalDeviceId][component] != status)
                            {
                                FirmwareUploadStatus currentStatus = m_componentStatus[physicalDeviceId][component];
                                if ((currentStatus == FirmwareUploadStatus.PASS || currentStatus == FirmwareUploadStatus.FAILED) &&
                                    status == FirmwareUploadStatus.IDLE)
                                {
                                    // should not reset anything from finished to idle
                                    continue;
                                }
                                if ((currentStatus == FirmwareUploadStatus.ACTIVE || currentStatus == FirmwareUploadStatus.WAITING) &&
                                    status == FirmwareUploadStatus.IDLE)
                                {
                                    // should not reset anything from active or wainting to idle.
                                    continue;
                                }
                                // Only real changes set the flag, so repeating the same status
                                // produces no event.
                                m_componentStatus[physicalDeviceId][component] = status;
                                m_bStatusChanged = true;
                            }
                        }
                    }
                }

                lock (m_deviceConnectionStatusLocker)
                {
                    if (m_deviceConnectionStatus.ContainsKey(physicalDeviceId) && connectionStatus != m_deviceConnectionStatus[physicalDeviceId])
                    {
                        // Resets the overall connection status to NONE, so Calculate, which runs
                        // below because the flag is now set, rebuilds it from all physical
                        // devices.
                        m_logicalDeviceConnectionStatus = FirmwareUploadConnectionStatus.NONE;
                        m_deviceConnectionStatus[physicalDeviceId] = connectionStatus;
                        m_bConnectionStatusChanged = true;
                    }
                }

                // This also runs when a flag was already set by an earlier change the event thread
                // has not yet consumed.
                if (m_bStatusChanged || m_bConnectionStatusChanged)
                {
                    Calculate();
                }
            }

            /// <summary>
            /// Set component upload status
            /// Determines new and old device and logical status
            /// </summary>
            public void SetComponentStatus(ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status)
            {
                // Same PRIMARY_APP/PRIMARY_LOADER to MCU mapping as SetOverallStatus. Unlike
                // SetOverallStatus, this can move a WAITING or ACTIVE component back to IDLE,
                // because only PASS and FAILED are protected. An unknown physical device or
                // component is ignored.
                lock (m_componentStatusLocker)
                {
                    if (m_componentStatus.ContainsKey(physicalDeviceId))
                    {
                        OmneoComponent comp2use = component;
                        if (component == OmneoComponent.PRIMARY_APP || component == OmneoComponent.PRIMARY_LOADER)
                        {
                            if (m_componentStatus[physicalDeviceId].ContainsKey(OmneoComponent.MCU))
                            {
                                comp2use = OmneoComponent.MCU;
                            }
                        }

                        if (m_componentStatus[physicalDeviceId].ContainsKey(comp2use) && m_componentStatus[physicalDeviceId][comp2use] != status)
                        {
                            //store the status before change for next two if evaluation...
                            FirmwareUploadStatus currentStatus = m_componentStatus[physicalDeviceId][comp2use];
                            //We dont want to move any fail or pass status to 'idle'.
                            if ((currentStatus == FirmwareUploadStatus.PASS || currentStatus == FirmwareUploadStatus.FAILED) && (status == FirmwareUploadStatus.IDLE))
                            {
                                //should not reset anything from finished to idle
                                return;
                            }

                            // Calculate runs before the flag is set. The derived statuses are
                            // therefore current by the time the event thread can act on the flag.
                            m_componentStatus[physicalDeviceId][comp2use] = status;
                            // Update the total status
                            Calculate();
                            m_bStatusChanged = true;
                        }
                    }
                }
            }

            /// <summary>
            /// Records one component's progress, using the same MCU mapping. An unknown physical
            /// device or component, or an unchanged value, causes no work.
            /// </summary>
            public void SetComponentProgress(ulong physicalDeviceId, OmneoComponent component, double progress)
            {
                lock (m_componentProgressLocker)
                {
                    if (m_componentProgress.ContainsKey(physicalDeviceId))
                    {
                        lock (m_componentStatusLocker)
                        {
                            OmneoComponent comp2use = component;
                            if (component == OmneoComponent.PRIMARY_APP || component == OmneoComponent.PRIMARY_LOADER)
                            {
                                if (m_componentStatus[physicalDeviceId].ContainsKey(OmneoComponent.MCU))
                                {
                                    comp2use = OmneoComponent.MCU;
                                }
                            }

                            // Existence is checked in the status table while the progress table is
                            // read. Both are built with the same component keys.
                            if (m_componentStatus[physicalDeviceId].ContainsKey(comp2use) && m_componentProgress[physicalDeviceId][comp2use] != progress)
                            {
                                m_componentProgress[physicalDeviceId][comp2use] = progress;
                                // Update the total progress
                                Calculate();
                                // A progress change also reruns Calculate, which recomputes the
                                // statuses as well as the average.
                                m_bProgressChanged = true;
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Returns the status last derived by Calculate for this physical device, or IDLE when
            /// the id is unknown.
            /// </summary>
            public FirmwareUploadStatus GetPhysicalDeviceStatus(ulong physicalDeviceId)
            {
                FirmwareUploadStatus physicalDeviceStatus = FirmwareUploadStatus.IDLE;
                lock (m_physicalDeviceStatusLocker)
                {
                    if (m_physicalDeviceStatus != null && m_physicalDeviceStatus.ContainsKey(physicalDeviceId))
                    {
                        physicalDeviceStatus = m_physicalDeviceStatus[physicalDeviceId];
                    }
                }
                return physicalDeviceStatus;
            }

            /// <summary>
            /// Recounts components by status, both for each physical device and across the whole
            /// logical device, and derives their statuses with CalculateTotalStatus. It then
            /// averages progress over non-idle components and raises the connection status to the
            /// highest value among the physical devices.
            /// </summary>
            private void Calculate()
            {
                lock(m_componentProgressLocker)
                {
                    lock (m_componentStatusLocker)
                    {
                        int logicalIdleCount = 0;
                        int logicalWaitCount = 0;
                        int logicalActiveCount = 0;
                        int logicalFinishedCount = 0;
                        int logicalFailedCount = 0;
                        int logicalTotalComponents = 0;
                        int numComponentsProgress = 0;
                        double logicalProgress = 0;

                        foreach (ulong physicalDeviceId in m_componentStatus.Keys)
                        {
                            int deviceIdleCount = 0;
                            int deviceWaitCount = 0;
                            int deviceActiveCount = 0;
                            int deviceFinishedCount = 0;
                            int deviceFailedCount = 0;
                            int deviceTotalComponents = 0;

                            foreach (OmneoComponent component in m_componentStatus[physicalDeviceId].Keys)
                            {
                                FirmwareUploadStatus status = m_componentStatus[physicalDeviceId][component];

                                switch (status)
                                {
                                    case FirmwareUploadStatus.IDLE:
                                        ++logicalIdleCount;
                                        ++deviceIdleCount;
                                        break;
                                    case FirmwareUploadStatus.WAITING:
                                        ++logicalWaitCount;
                                        ++deviceWaitCount;
                                        break;
                                    case FirmwareUploadStatus.ACTIVE:
                                        ++logicalActiveCount;
                                        ++deviceActiveCount;
                                        break;
                                    case FirmwareUploadStatus.PASS:
                                        ++logicalFinishedCount;
                                        ++deviceFinishedCount;
                                        break;
                                    case FirmwareUploadStatus.FAILED:
                                        ++logicalFailedCount;
                                        ++deviceFailedCount;
                                        break;
                                }

                                ++logicalTotalComponents;
                                ++deviceTotalComponents;

                                // Idle components are left out so that components not yet started
                                // do not pull the average down. Example: ACTIVE at 50, PASS at 100
                                // and IDLE at 0 give (50+100)/2 = 75.
                                if (status != FirmwareUploadStatus.IDLE)
                                {
                                    // Calculate progress
                                    numComponentsProgress++;
                                    logicalProgress += m_componentProgress[physicalDeviceId][component];
                                }
                            }

                            lock (m_physicalDeviceStatusLocker)
                            {
                                m_physicalDeviceStatus[physicalDeviceId] = CalculateTotalStatus(deviceIdleCount, deviceWaitCount, deviceActiveCount,
                                    deviceFinishedCount, deviceFailedCount, deviceTotalComponents);
                            }
                        }

                        m_logicalDeviceStatus = CalculateTotalStatus(logicalIdleCount, logicalWaitCount, logicalActiveCount,
                            logicalFinishedCount, logicalFailedCount, logicalTotalComponents);

                        if (numComponentsProgress != 0)
                        {
                            double newProgress = logicalProgress / numComponentsProgress;
                            if (newProgress + 1.0 > m_logicalDeviceProgress || newProgress < m_logicalDeviceProgress)
                            {
                                // Stored as a whole number: (50+100+100)/3 = 83.33 becomes 83.
                                m_logicalDeviceProgress = (int)(logicalProgress / numComponentsProgress);
                            }
                        }
                        else
                        {
                            // With every component idle, or none at all, progress is 0.
                            m_logicalDeviceProgress = 0;
                        }
                    }
                }

                // Here the connection status can only rise, to the greatest enum value among the
                // physical devices. It is lowered only by the NONE reset in SetOverallStatus.
                lock (m_deviceConnectionStatusLocker)
                {
                    foreach (FirmwareUploadConnectionStatus connectionStatus in m_deviceConnectionStatus.Values)
                    {
                        if ((int)connectionStatus > (int)m_logicalDeviceConnectionStatus)
                        {
                            m_logicalDeviceConnectionStatus = connectionStatus;
                        }
                    }
                }
            }

            /// <summary>
            /// Reduces status counts to one status. With 3 components: 3 idle give IDLE, 1 waiting
            /// and 2 idle give WAITING, and 1 pass, 1 waiting and 1 idle give ACTIVE. Also with 3:
            /// 2 pass and 1 idle give PASS, while 1 pass, 1 failed and 1 idle give FAILED. Zero
            /// components count as all idle, giving IDLE.
            /// </summary>
            private static FirmwareUploadStatus CalculateTotalStatus(int genericDeviceIdleCount,
                int genericDeviceWaitingCount, int genericDeviceActiveCount, int genericDeviceFinishedCount, int genericDeviceFailedCount, int genericDeviceTotalComponents)
            {
                FirmwareUploadStatus genericDeviceStatus = FirmwareUploadStatus.IDLE;

                if (genericDeviceIdleCount == genericDeviceTotalComponents)
                {
                    // All idle
                    genericDeviceStatus = FirmwareUploadStatus.IDLE;
                }
                else if (genericDeviceWaitingCount + genericDeviceIdleCount == genericDeviceTotalComponents)
                {
                    // All idle or waiting
                    genericDeviceStatus = FirmwareUploadStatus.WAITING;
                }
                else if (genericDeviceActiveCount > 0 || (((genericDeviceFinishedCount + genericDeviceFailedCount) > 0) && genericDeviceWaitingCount > 0))
                {
                    // Any active, finished or waiting
                    genericDeviceStatus = FirmwareUploadStatus.ACTIVE;
                }
                else if (genericDeviceFinishedCount + genericDeviceIdleCount == genericDeviceTotalComponents)
                {
                    // finished or idle state
                    genericDeviceStatus = FirmwareUploadStatus.PASS;
                }
                else
                {
                    // combinations of passed and failed with idle state
                    genericDeviceStatus = FirmwareUploadStatus.FAILED;
                }

                return genericDeviceStatus;
            }
        }

        /// <summary>
        /// One progress report, carried from SetComponentProgress through the queue to the event
        /// thread. Its values are fixed at construction.
        /// </summary>
        internal sealed class ComponentProgress
        {
            private ulong m_logicalDeviceId;
            private ulong m_physicalDeviceId;
            private OmneoComponent m_ocpComponent;
            private double m_progress;

            public ulong LogicalDeviceId
            {
                get { return m_logicalDeviceId; }
            }

            public ulong PhysicalDeviceId
            {
                get { return m_physicalDeviceId; }
            }

            public OmneoComponent Component
            {
                get { return m_ocpComponent; }
            }

            public double Progress
            {
                get { return m_progress; }
            }

            public ComponentProgress(ulong logicalDeviceId, ulong physicalDeviceId, OmneoComponent component, double progress)
            {
                m_logicalDeviceId = logicalDeviceId;
                m_physicalDeviceId = physicalDeviceId;
                m_ocpComponent = component;
                m_progress = progress;
            }
        }
    }
}
