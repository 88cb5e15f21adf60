/*
 * Tracks firmware upload status, connection status and progress for logical devices and for the
 * physical devices and components inside them, and turns changes into GUI events on a background
 * thread. Callers register devices with AddLogicalDevice, set component status directly with
 * SetComponentStatus, and queue component progress with SetComponentProgress. The private
 * LogicalDeviceStatus recomputes the per-physical-device and per-logical-device roll-ups and
 * raises change flags. Once Initialize has started the generator thread, it runs a pass every
 * second: it drains the progress queue, reads and clears each device's flags, and raises events
 * without holding any lock. Locks are always taken in the order progress queue, then logical
 * device map, then physical device map.
 */
using Ixdalin.Omneo.DataTypes;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.StandardComponents;
using Oca.Occ.DataTypes.StandardComponents.Monitoring;
using Oca.Occ.DataTypes.StandardComponents.Upgrade;
using System;
using System.Collections.Generic;
using System.Threading;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    public class DeviceStatus
    {
        #region EventDefines
        /// <summary>
        /// Every event below is raised only from the EventGenerator thread, so handlers run on that
        /// thread, not on the thread that changed the status. Each status, connection, progress and
        /// component event carries the changes of a single logical device.
        /// </summary>
        public event EventHandler<GUIComponentProgressEventArgs> ComponentUploadProgress;
        public event EventHandler<GUIComponentStatusEventArgs> ComponentUploadStatus;
        public event EventHandler<GUILogicalDeviceProgressEventArgs> LogicalDeviceUploadProgress;
        public event EventHandler<GUILogicalDeviceStatusEventArgs> LogicalDeviceUploadStatus;
        public event EventHandler<GUILogicalDeviceConnectionStatusEventArgs> LogicalDeviceConnectionStatus;
        public event EventHandler<PhysicalDeviceIdEventArgs> PhysicalDeviceUploadStart;
        public event EventHandler<PhysicalDeviceIdEventArgs> PhysicalDeviceUploadFinished;
        public event EventHandler<BooleanEventArgs> UploadInProgress;
        #endregion //EventDefines

        /// <summary>
        /// Milliseconds slept between generator passes. Teardown also uses it as the longest time
        /// it waits for the thread to exit before aborting it.
        /// </summary>
        private const int EVENT_GENERATOR_INTERVAL = 1000;
        /// <summary>
        /// Guards m_logicalDeviceStatus and every LogicalDeviceStatus inside it. All calls into
        /// LogicalDeviceStatus from this class are made while holding it. When both lockers are
        /// needed, it is taken before m_physicalDeviceStatusLocker.
        /// </summary>
        private object m_logicalDeviceStatusLocker = new object();
        /// <summary>
        /// Guards m_physicalDeviceStatus, which holds the status the generator last saw for each
        /// physical device, not the live one. The generator compares it with the live roll-up to
        /// raise PhysicalDeviceUploadStart and PhysicalDeviceUploadFinished.
        /// </summary>
        private object m_physicalDeviceStatusLocker = new object();

        // logical device id -> status
        private Dictionary<ulong, LogicalDeviceStatus> m_logicalDeviceStatus;

        // physical device id -> status
        private Dictionary<ulong, FirmwareUploadStatus> m_physicalDeviceStatus;

        // Event generator
        private bool m_bEventGeneratorRunning;
        /// <summary>
        /// Created by Initialize and cleared by Teardown. m_bEventGeneratorRunning is set to true
        /// by the thread itself when it starts, and is read once per pass.
        /// </summary>
        private Thread m_eventGeneratorThread;

        /// <summary>
        /// Number of logical devices that were Waiting or Active in the generator's last completed
        /// pass. Only the generator thread writes it.
        /// </summary>
        private int m_devicesUploading;

        // queued component progress updates, processed by the event generator
        private Queue<ComponentProgress> m_componentProgressQueue;

        /// <summary>
        /// Only creates the empty maps and queue. No thread runs and no event fires until
        /// Initialize is called.
        /// </summary>
        public DeviceStatus()
        {
            m_logicalDeviceStatus = new Dictionary<ulong, LogicalDeviceStatus>();
            m_physicalDeviceStatus = new Dictionary<ulong, FirmwareUploadStatus>();
            m_componentProgressQueue = new Queue<ComponentProgress>();
        }

        /// <summary>
        /// Starts the generator thread. Until it runs, queued progress is never applied to any
        /// device and no event is raised.
        /// </summary>
        public void Initialize()
        {
            m_eventGeneratorThread = new Thread(new ThreadStart(EventGenerator));
            m_eventGeneratorThread.Name = "EventGenerator";
            m_eventGeneratorThread.Start();
        }

        /// <summary>
        /// Clears the run flag and waits up to one interval for the loop to exit. The loop only
        /// checks the flag at the top of a pass, after its sleep, so a thread still running after
        /// that wait is aborted. Does nothing if Initialize was never called or Teardown already
        /// ran.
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
        /// Returns the rolled-up status of the logical device as last computed by
        /// LogicalDeviceStatus. An unknown id returns Idle, so callers cannot tell an unknown
        /// device from an idle one.
        /// </summary>
        public FirmwareUploadStatus GetLogicalDeviceStatus(ulong logicalDeviceId)
        {
            FirmwareUploadStatus status = FirmwareUploadStatus.Idle;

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
        /// Returns the logical device's average progress, or 0.0 for an unknown id. Progress
        /// arrives through the queue, so this value lags SetComponentProgress by up to one
        /// generator interval.
        /// </summary>
        public double GetLogicalDeviceProgress(ulong logicalDeviceId)
        {
            double progress = 0.0;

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
        /// Registers a logical device, or refreshes the connection state of its physical devices
        /// when it is registered again. An existing entry is kept, not replaced, so a second call
        /// with different physical devices or components does not rebuild the per-component maps.
        /// </summary>
        public void AddLogicalDevice(LogicalDevice logicalDevice)
        {
            lock (m_logicalDeviceStatusLocker)
            {
                if (!m_logicalDeviceStatus.ContainsKey(logicalDevice.LogicalDeviceId))
                {
                    m_logicalDeviceStatus.Add(logicalDevice.LogicalDeviceId, new LogicalDeviceStatus(logicalDevice));
                }

                // New physical ids are recorded as Idle in the reported-status map. For ids
                // already there, the logical device's stored connection status is updated from the
                // PhysicalDevice passed in. Passing Idle leaves any Waiting, Active, Finished or
                // Failed component unchanged, so in practice only the connection status can change
                // here.
                lock (m_physicalDeviceStatusLocker)
                {
                    foreach (PhysicalDevice pd in logicalDevice.PhysicalDevices.Values)
                    {
                        if (!m_physicalDeviceStatus.ContainsKey(pd.PhysicalDeviceId))
                        {
                            m_physicalDeviceStatus.Add(pd.PhysicalDeviceId, FirmwareUploadStatus.Idle);
                        }
                        else
                        {
                            m_logicalDeviceStatus[logicalDevice.LogicalDeviceId].SetOverallStatus(pd.PhysicalDeviceId, pd.DeviceConnectionStatus, FirmwareUploadStatus.Idle);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Marks the logical device's physical devices as NotConnected instead of deleting
        /// anything. The entry stays in the map, so GetLogicalDeviceStatus still answers for it and
        /// the generator keeps visiting it. Unknown logical ids are ignored, and only physical ids
        /// also present in the reported-status map are updated.
        /// </summary>
        public void RemoveLogicalDevice(ulong logicalDeviceId)
        {
            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                {
                    lock (m_physicalDeviceStatusLocker)
                    {
                        foreach (ulong physicalDeviceId in m_logicalDeviceStatus[logicalDeviceId].ComponentStatus.Keys)
                        {
                            if (m_physicalDeviceStatus.ContainsKey(physicalDeviceId))
                            {
                                m_logicalDeviceStatus[logicalDeviceId].SetOverallStatus(physicalDeviceId, FirmwareUploadConnectionStatus.NotConnected, FirmwareUploadStatus.Idle);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies a component status at once under the logical lock. The roll-up is recomputed
        /// immediately, but the GUI only hears of it on the generator's next pass. Unknown logical
        /// ids are ignored.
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
        /// Only queues the update under the queue's own lock, without taking the logical lock, so
        /// it returns quickly. The generator applies queued updates in arrival order on its next
        /// pass and drops any whose logical id is unknown by then.
        /// </summary>
        public void SetComponentProgress(ulong logicalDeviceId, ulong physicalDeviceId, OmneoComponent component, double progress)
        {
            lock (m_componentProgressQueue)
            {
                m_componentProgressQueue.Enqueue(new ComponentProgress(logicalDeviceId, physicalDeviceId, component, progress));
            }
        }

        /// <summary>
        /// Value from the generator's last pass, so it can lag the real status by up to one
        /// interval. It is only updated while the generator runs.
        /// </summary>
        public int DevicesUploading
        {
            get { return m_devicesUploading; }
        }

        /// <summary>
        /// Check if the logical device has an upload in progress
        /// </summary>
        /// <param name="logicalDeviceId">The id of the logical device</param>
        /// <returns>True if device is uploading, False otherwise</returns>
        public bool IsLogicalDeviceBusyUploading(ulong logicalDeviceId)
        {
            bool bBusy = false;

            lock (m_logicalDeviceStatusLocker)
            {
                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                {
                    // Waiting counts as uploading, not only Active; see IsStateUploading.
                    if (IsStateUploading(m_logicalDeviceStatus[logicalDeviceId].Status))
                    {
                        bBusy = true;
                    }
                }
            }

            return bBusy;
        }

        #region EventGenerator
        /// <summary>
        /// Periodically processes queued progress updates and raises the GUI events for changed devices
        /// </summary>
        private void EventGenerator()
        {
            m_bEventGeneratorRunning = true;

            while (m_bEventGeneratorRunning)
            {
                try
                {
                    // The queue lock is held for the whole drain, so SetComponentProgress callers
                    // wait while it runs. The logical lock is taken per item, which keeps the
                    // order queue, then logical device.
                    lock (m_componentProgressQueue)
                    {
                        while (m_componentProgressQueue.Count > 0)
                        {
                            lock (m_logicalDeviceStatusLocker)
                            {
                                ComponentProgress componentProgress = m_componentProgressQueue.Dequeue();
                                // Progress for a logical id that is no longer registered is
                                // discarded.
                                if (m_logicalDeviceStatus.ContainsKey(componentProgress.LogicalDeviceId))
                                {
                                    m_logicalDeviceStatus[componentProgress.LogicalDeviceId].SetComponentProgress(componentProgress.PhysicalDeviceId, componentProgress.Component, componentProgress.Progress);
                                }
                            }
                        }
                    }

                    // Counts logical devices that are Waiting or Active in this pass. It is
                    // compared with m_devicesUploading at the end of the pass to detect the start
                    // and end of uploads.
                    int devicesUploading = 0;
                    List<ulong> logicalDeviceIds;

                    lock (m_logicalDeviceStatusLocker)
                    {
                        // Works on a copy of the ids, so the lock is released between devices and
                        // other threads can add devices meanwhile. A device added after this copy
                        // is picked up on the next pass.
                        logicalDeviceIds = new List<ulong>(m_logicalDeviceStatus.Keys);
                    }

                    foreach (ulong logicalDeviceId in logicalDeviceIds)
                    {
                        // Fresh change sets are built for each logical device, so each raised
                        // event describes exactly one logical device.
                        Dictionary<ulong, FirmwareUploadStatus> logicalDeviceStatusChanges = new Dictionary<ulong, FirmwareUploadStatus>();
                        Dictionary<ulong, FirmwareUploadConnectionStatus> connectionStatusChanges = new Dictionary<ulong, FirmwareUploadConnectionStatus>();
                        Dictionary<ulong, double> logicalDeviceProgressChanges = new Dictionary<ulong, double>();
                        Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> componentStatusChanges = new Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>>();
                        Dictionary<ulong, Dictionary<OmneoComponent, double>> componentProgressChanges = new Dictionary<ulong, Dictionary<OmneoComponent, double>>();

                        bool bDeviceKnown = true;
                        lock (m_logicalDeviceStatusLocker)
                        {
                            if (!m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                            {
                                bDeviceKnown = false;
                            }
                        }

                        if (bDeviceKnown)
                        {
                            bool bStatusChanged = false;
                            bool bConnectionStatusChanged = false;
                            FirmwareUploadStatus status = FirmwareUploadStatus.Idle;
                            FirmwareUploadConnectionStatus connectionStatus = FirmwareUploadConnectionStatus.Idle;
                            List<ulong> physicalDeviceIds = null;

                            // Reads the roll-up and clears the status and connection flags in the
                            // same locked section. A change made by another thread after this
                            // point sets the flag again and is reported on the next pass, not
                            // lost.
                            lock (m_logicalDeviceStatusLocker)
                            {
                                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                                {
                                    LogicalDeviceStatus logicalDeviceStatus = m_logicalDeviceStatus[logicalDeviceId];

                                    if (IsStateUploading(logicalDeviceStatus.Status))
                                    {
                                        devicesUploading++;
                                    }

                                    bStatusChanged = logicalDeviceStatus.StatusChanged;
                                    bConnectionStatusChanged = logicalDeviceStatus.ConnectionStatusChanged;
                                    status = logicalDeviceStatus.Status;
                                    connectionStatus = logicalDeviceStatus.ConnectionStatus;
                                    // Copy of this logical device's physical ids, used below after
                                    // the lock is released.
                                    physicalDeviceIds = new List<ulong>(logicalDeviceStatus.ComponentStatus.Keys);

                                    if (bStatusChanged)
                                    {
                                        logicalDeviceStatus.ResetStatusChanged();
                                    }

                                    if (bConnectionStatusChanged)
                                    {
                                        logicalDeviceStatus.ResetConnectionStatusChanged();
                                    }
                                }
                            }

                            // When the status or the connection changed, the component statuses of
                            // every physical device in this logical device are sent, not only the
                            // ones that changed. Each physical device is also checked for an
                            // upload start or end.
                            if (bStatusChanged || bConnectionStatusChanged)
                            {
                                if (bStatusChanged)
                                {
                                    logicalDeviceStatusChanges.Add(logicalDeviceId, status);
                                }

                                if (bConnectionStatusChanged)
                                {
                                    connectionStatusChanges.Add(logicalDeviceId, connectionStatus);
                                }

                                foreach (ulong physicalDeviceId in physicalDeviceIds)
                                {
                                    if (!componentStatusChanges.ContainsKey(physicalDeviceId))
                                    {
                                        componentStatusChanges.Add(physicalDeviceId, new Dictionary<OmneoComponent, FirmwareUploadStatus>());
                                    }

                                    bool bUploadStarted = false;
                                    bool bUploadFinished = false;

                                    lock (m_logicalDeviceStatusLocker)
                                    {
                                        lock (m_physicalDeviceStatusLocker)
                                        {
                                            // Compares the live roll-up for this physical device
                                            // with the status last reported. Example: stored Idle
                                            // and live Waiting raises Start, and stored Active and
                                            // live Finished raises Finished. Waiting to Active
                                            // raises nothing but still updates the stored value.
                                            // The stored value is shared by every logical device
                                            // that contains the physical id.
                                            if (m_physicalDeviceStatus.ContainsKey(physicalDeviceId) && m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                                            {
                                                FirmwareUploadStatus physicalDeviceStatus = m_logicalDeviceStatus[logicalDeviceId].GetPhysicalDeviceStatus(physicalDeviceId);
                                                if (m_physicalDeviceStatus[physicalDeviceId] != physicalDeviceStatus)
                                                {
                                                    if (IsStateUploading(physicalDeviceStatus) && !IsStateUploading(m_physicalDeviceStatus[physicalDeviceId]))
                                                    {
                                                        bUploadStarted = true;
                                                    }
                                                    else if (!IsStateUploading(physicalDeviceStatus) && IsStateUploading(m_physicalDeviceStatus[physicalDeviceId]))
                                                    {
                                                        bUploadFinished = true;
                                                    }

                                                    m_physicalDeviceStatus[physicalDeviceId] = physicalDeviceStatus;
                                                }
                                            }
                                        }
                                    }

                                    // Raised outside the locks, so the generator thread holds none
                                    // of them while a handler runs.
                                    if (bUploadStarted && PhysicalDeviceUploadStart != null)
                                    {
                                        PhysicalDeviceUploadStart(this, new PhysicalDeviceIdEventArgs(physicalDeviceId));
                                    }

                                    if (bUploadFinished && PhysicalDeviceUploadFinished != null)
                                    {
                                        PhysicalDeviceUploadFinished(this, new PhysicalDeviceIdEventArgs(physicalDeviceId));
                                    }

                                    lock (m_logicalDeviceStatusLocker)
                                    {
                                        if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId))
                                        {
                                            // The physical id came from this same logical device's
                                            // component map, and that map's keys are fixed at
                                            // construction, so the lookup finds an entry.
                                            Dictionary<OmneoComponent, FirmwareUploadStatus> componentStatus = m_logicalDeviceStatus[logicalDeviceId].ComponentStatus[physicalDeviceId];
                                            foreach (OmneoComponent component in componentStatus.Keys)
                                            {
                                                // Copies the current status of every component. When
                                                // DeviceFirmware is present, the
                                                // AudioBlockController and DisplayController entries
                                                // themselves stay Idle, because all their updates
                                                // are redirected to DeviceFirmware.
                                                componentStatusChanges[physicalDeviceId][component] = componentStatus[component];
                                            }
                                        }
                                    }
                                }
                            }

                            lock (m_logicalDeviceStatusLocker)
                            {
                                // Progress is handled apart from status: it is reported whenever
                                // the progress flag is set, even when status did not change. The
                                // flag is cleared in the same locked section that reads the
                                // values.
                                if (m_logicalDeviceStatus.ContainsKey(logicalDeviceId) && m_logicalDeviceStatus[logicalDeviceId].ProgressChanged)
                                {
                                    LogicalDeviceStatus logicalDeviceStatus = m_logicalDeviceStatus[logicalDeviceId];
                                    logicalDeviceStatus.ResetProgressChanged();
                                    logicalDeviceProgressChanges.Add(logicalDeviceId, logicalDeviceStatus.Progress);

                                    // The current progress of all components of all physical
                                    // devices is sent, not only the values that changed.
                                    foreach (ulong physicalDeviceId in new List<ulong>(logicalDeviceStatus.ComponentStatus.Keys))
                                    {
                                        if (!componentProgressChanges.ContainsKey(physicalDeviceId))
                                        {
                                            componentProgressChanges.Add(physicalDeviceId, new Dictionary<OmneoComponent, double>());
                                        }

                                        Dictionary<OmneoComponent, double> componentProgress = logicalDeviceStatus.ComponentProgress[physicalDeviceId];
                                        foreach (OmneoComponent component in new List<OmneoComponent>(componentProgress.Keys))
                                        {
                                            componentProgressChanges[physicalDeviceId][component] = componentProgress[component];
                                        }
                                    }
                                }
                            }

                            // Each event is raised only when it has something to report and a
                            // handler is attached. Each dictionary holds at most the one logical
                            // id of this iteration.
                            if (logicalDeviceStatusChanges.Keys.Count > 0 && LogicalDeviceUploadStatus != null)
                            {
                                LogicalDeviceUploadStatus(this, new GUILogicalDeviceStatusEventArgs(logicalDeviceStatusChanges));
                            }

                            if (connectionStatusChanges.Keys.Count > 0 && LogicalDeviceConnectionStatus != null)
                            {
                                LogicalDeviceConnectionStatus(this, new GUILogicalDeviceConnectionStatusEventArgs(connectionStatusChanges));
                            }

                            if (logicalDeviceProgressChanges.Keys.Count > 0 && LogicalDeviceUploadProgress != null)
                            {
                                LogicalDeviceUploadProgress(this, new GUILogicalDeviceProgressEventArgs(logicalDeviceProgressChanges));
                            }

                            if (componentStatusChanges.Keys.Count > 0 && ComponentUploadStatus != null)
                            {
                                ComponentUploadStatus(this, new GUIComponentStatusEventArgs(componentStatusChanges));
                            }

                            if (componentProgressChanges.Keys.Count > 0 && ComponentUploadProgress != null)
                            {
                                ComponentUploadProgress(this, new GUIComponentProgressEventArgs(componentProgressChanges));
                            }
                        }
                    }

                    // Raises UploadInProgress only when the count crosses zero. Example: 0 then 2
                    // raises true, 2 then 1 raises nothing, and 1 then 0 raises false.
                    if ((m_devicesUploading == 0 && devicesUploading > 0) || (devicesUploading == 0 && m_devicesUploading > 0))
                    {
                        if (UploadInProgress != null)
                        {
                            UploadInProgress(this, new BooleanEventArgs(devicesUploading > 0));
                        }
                    }

                    m_devicesUploading = devicesUploading;
                }
                catch (InvalidOperationException ex)
                {
                    // Only InvalidOperationException is caught. After logging, the loop sleeps and
                    // tries again on the next pass, and m_devicesUploading keeps its old value for
                    // a pass that threw.
                    OcfHostInterface.LogError("Exception in generating GUI events {0} {1} {2} {3}", new object[] { ex.Message, ex.StackTrace, ex.Source, ex.InnerException });
                }

                // The sleep is outside the try, so every pass, failed or not, is followed by a
                // full interval.
                Thread.Sleep(EVENT_GENERATOR_INTERVAL);
            }
        }

        /// <summary>
        /// Waiting and Active count as uploading; Idle, Finished and Failed do not. Used for the
        /// busy check, the uploading count and the physical start and finish events.
        /// </summary>
        private bool IsStateUploading(FirmwareUploadStatus status)
        {
            return (FirmwareUploadStatus.Active == status) || (FirmwareUploadStatus.Waiting == status);
        }

        /// <summary>
        /// Per-logical-device model holding status, connection status and progress for each
        /// component of each physical device. Calculate rolls these up into per-physical-device and
        /// logical-device values, and change flags record what the generator must report before it
        /// clears them. The four maps are filled together in the constructor with the same physical
        /// ids and, per physical device, the same component keys. No later method adds or removes
        /// keys.
        /// </summary>
        private class LogicalDeviceStatus
        {
            private FirmwareUploadStatus m_logicalDeviceStatus;
            private FirmwareUploadConnectionStatus m_logicalDeviceConnectionStatus;
            private double m_logicalDeviceProgress;

            // physical device id -> status
            private Dictionary<ulong, FirmwareUploadStatus> m_physicalDeviceStatus;
            /// <summary>
            /// These lockers nest inside the outer class's logical lock, which every caller from
            /// DeviceStatus holds. Calculate takes locks its caller may already hold, which Monitor
            /// allows on the same thread.
            /// </summary>
            private object m_physicalDeviceStatusLocker;

            // physical device id -> connection status
            private Dictionary<ulong, FirmwareUploadConnectionStatus> m_deviceConnectionStatus;
            private object m_deviceConnectionStatusLocker;

            // physical device id -> component status
            private Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> m_componentStatus;
            private object m_componentStatusLocker;

            // physical device id -> component progress
            private Dictionary<ulong, Dictionary<OmneoComponent, double>> m_componentProgress;
            private object m_componentProgressLocker;

            /// <summary>
            /// Set on a status or connection change and cleared only by the generator through the
            /// Reset methods. Several changes within one interval therefore produce a single
            /// report.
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
            /// Builds the maps from the device's physical devices and their reported versions. Each
            /// distinct component gets status Idle and progress 0.0, and a physical device with
            /// null Versions gets empty component maps.
            /// </summary>
            public LogicalDeviceStatus(LogicalDevice logicalDevice)
            {
                m_physicalDeviceStatusLocker = new object();
                m_deviceConnectionStatusLocker = new object();
                m_componentStatusLocker = new object();
                m_componentProgressLocker = new object();

                m_physicalDeviceStatus = new Dictionary<ulong, FirmwareUploadStatus>(); // contains a mapping of physical id -> physical device overall status (finished, failed, idle, etc)
                m_deviceConnectionStatus = new Dictionary<ulong, FirmwareUploadConnectionStatus>(); // contains a mapping of physical id -> physical device connection status
                m_componentStatus = new Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>>(); // contains a mapping of physical id, component -> physical device status (finished, failed, idle, etc)
                m_componentProgress = new Dictionary<ulong, Dictionary<OmneoComponent, double>>(); // contains a mapping of physical id, component -> progress

                // Starting point for the connection roll-up in the loop below.
                m_logicalDeviceConnectionStatus = logicalDevice.IsPartiallyDiscovered ? FirmwareUploadConnectionStatus.PartiallyDiscovered : FirmwareUploadConnectionStatus.Idle;

                foreach (PhysicalDevice physicalDevice in logicalDevice.PhysicalDevices.Values)
                {
                    Dictionary<OmneoComponent, FirmwareUploadStatus> temp = new Dictionary<OmneoComponent, FirmwareUploadStatus>();
                    Dictionary<OmneoComponent, double> temp2 = new Dictionary<OmneoComponent, double>();
                    if (physicalDevice.Versions != null)
                    {
                        foreach (OcaVersion version in physicalDevice.Versions)
                        {
                            if (!temp.ContainsKey(version.Component))
                            {
                                temp.Add(version.Component, FirmwareUploadStatus.Idle);
                                temp2.Add(version.Component, 0.0);
                            }
                        }
                    }

                    lock (m_physicalDeviceStatusLocker)
                    {
                        m_physicalDeviceStatus.Add(physicalDevice.PhysicalDeviceId, FirmwareUploadStatus.Idle);
                    }

                    lock (m_deviceConnectionStatusLocker)
                    {
                        m_deviceConnectionStatus.Add(physicalDevice.PhysicalDeviceId, physicalDevice.DeviceConnectionStatus);
                    }

                    lock (m_componentStatusLocker)
                    {
                        m_componentStatus.Add(physicalDevice.PhysicalDeviceId, temp);
                    }

                    lock (m_componentProgressLocker)
                    {
                        m_componentProgress.Add(physicalDevice.PhysicalDeviceId, temp2);
                    }

                    // Any Connected physical device makes the logical device Connected.
                    // PartiallyConnected applies only when no Connected one has been seen so far.
                    // Example: PartiallyConnected then Connected gives Connected, and Connected
                    // then PartiallyConnected stays Connected. Calculate is not run here, so
                    // per-physical statuses stay Idle until the first change.
                    if (FirmwareUploadConnectionStatus.Connected == physicalDevice.DeviceConnectionStatus)
                    {
                        m_logicalDeviceConnectionStatus = FirmwareUploadConnectionStatus.Connected;
                    }
                    else if ((FirmwareUploadConnectionStatus.PartiallyConnected == physicalDevice.DeviceConnectionStatus) && (FirmwareUploadConnectionStatus.Connected != m_logicalDeviceConnectionStatus))
                    {
                        m_logicalDeviceConnectionStatus = FirmwareUploadConnectionStatus.PartiallyConnected;
                    }
                }

                m_logicalDeviceStatus = FirmwareUploadStatus.Idle;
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
            /// Applies one status to every component of the physical device, redirecting
            /// AudioBlockController and DisplayController to DeviceFirmware when it exists, and
            /// records the connection status. The roll-up is recalculated when either flag is set,
            /// including a flag left over from an earlier change the generator has not collected
            /// yet.
            /// </summary>
            public void SetOverallStatus(ulong physicalDeviceId, FirmwareUploadConnectionStatus connectionStatus, FirmwareUploadStatus status)
            {
                lock (m_componentStatusLocker)
                {
                    if (m_componentStatus.ContainsKey(physicalDeviceId))
                    {
                        List<OmneoComponent> componentNames = new List<OmneoComponent>();
                        foreach (OmneoComponent component in m_componentStatus[physicalDeviceId].Keys)
                        {
                            componentNames.Add(component);
                        }

                        foreach (OmneoComponent component in componentNames)
                        {
                            OmneoComponent componentForStatusLookup = component;
                            // Audio block and Display controller share the status of the Device Firmware component when it is present
                            if (component == OmneoComponent.AudioBlockController || component == OmneoComponent.DisplayController)
                            {
                                if (m_componentStatus[physicalDeviceId].ContainsKey(OmneoComponent.DeviceFirmware))
                                {
                                    componentForStatusLookup = OmneoComponent.DeviceFirmware;
                                }
                            }

                            if (m_componentStatus[physicalDeviceId].ContainsKey(componentForStatusLookup) &&
                                (m_componentStatus[physicalDeviceId][componentForStatusLookup] != status))
                            {
                                FirmwareUploadStatus componentStatus = m_componentStatus[physicalDeviceId][componentForStatusLookup];

                                // Idle never replaces a component that is Finished, Failed,
                                // Waiting or Active, so a device-wide Idle cannot wipe out results
                                // or an upload in progress. Unlike SetComponentStatus, this method
                                // cannot reset a Waiting or Active component to Idle.
                                if (!(((FirmwareUploadStatus.Finished == componentStatus) || (FirmwareUploadStatus.Failed == componentStatus)) &&
                                    (FirmwareUploadStatus.Idle == status)))
                                {
                                    if (!(((FirmwareUploadStatus.Waiting == componentStatus) || (FirmwareUploadStatus.Active == componentStatus)) &&
                                    (FirmwareUploadStatus.Idle == status)))
                                    {
                                        m_componentStatus[physicalDeviceId][componentForStatusLookup] = status;
                                        m_bStatusChanged = true;
                                    }
                                }
                            }
                        }
                    }
                }

                lock (m_deviceConnectionStatusLocker)
                {
                    // On a change, the logical connection status is first reset to Idle, because
                    // Calculate can only raise it to a larger value. The reset lets it fall when a
                    // physical device loses its connection. An unknown physical id is ignored.
                    if (m_deviceConnectionStatus.ContainsKey(physicalDeviceId) && (connectionStatus != m_deviceConnectionStatus[physicalDeviceId]))
                    {
                        m_logicalDeviceConnectionStatus = FirmwareUploadConnectionStatus.Idle;
                        m_deviceConnectionStatus[physicalDeviceId] = connectionStatus;
                        m_bConnectionStatusChanged = true;
                    }
                }

                if (m_bStatusChanged || m_bConnectionStatusChanged)
                {
                    Calculate();
                }
            }

            /// <summary>
            /// Sets one component's status, redirecting AudioBlockController and DisplayController
            /// to DeviceFirmware when the device has it. Example: DisplayController set to Active
            /// on a device with DeviceFirmware changes the DeviceFirmware entry to Active and
            /// leaves the DisplayController entry as it was. Unknown devices or components and
            /// unchanged values are ignored.
            /// </summary>
            public void SetComponentStatus(ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status)
            {
                lock (m_componentStatusLocker)
                {
                    if (m_componentStatus.ContainsKey(physicalDeviceId))
                    {
                        OmneoComponent componentForStatusSetting = component;
                        // Audio block and Display controller share the status of the Device Firmware component when it is present
                        if (component == OmneoComponent.AudioBlockController || component == OmneoComponent.DisplayController)
                        {
                            if (m_componentStatus[physicalDeviceId].ContainsKey(OmneoComponent.DeviceFirmware))
                            {
                                componentForStatusSetting = OmneoComponent.DeviceFirmware;
                            }
                        }

                        if (m_componentStatus[physicalDeviceId].ContainsKey(componentForStatusSetting) &&
                            (m_componentStatus[physicalDeviceId][componentForStatusSetting] != status))
                        {
                            FirmwareUploadStatus currentStatus = m_componentStatus[physicalDeviceId][componentForStatusSetting];

                            // Only Finished and Failed are protected from a reset to Idle here; a
                            // Waiting or Active component can be set back to Idle.
                            if (!(((FirmwareUploadStatus.Finished == currentStatus) || (FirmwareUploadStatus.Failed == currentStatus)) &&
                                (FirmwareUploadStatus.Idle == status)))
                            {
                                m_componentStatus[physicalDeviceId][componentForStatusSetting] = status;
                                Calculate();
                                m_bStatusChanged = true;
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Stores progress with the same redirection as status. It checks the physical id in
            /// the progress map and the component in the status map, relying on both maps sharing
            /// keys. Any different value, larger or smaller, counts as a change and triggers
            /// Calculate.
            /// </summary>
            public void SetComponentProgress(ulong physicalDeviceId, OmneoComponent component, double progress)
            {
                lock (m_componentProgressLocker)
                {
                    if (m_componentProgress.ContainsKey(physicalDeviceId))
                    {
                        lock (m_componentStatusLocker)
                        {
                            OmneoComponent componentForProgressSetting = component;
                            // Audio block and Display controller share the progress of the Device Firmware component when it is present
                            if (component == OmneoComponent.AudioBlockController || component == OmneoComponent.DisplayController)
                            {
                                if (m_componentStatus[physicalDeviceId].ContainsKey(OmneoComponent.DeviceFirmware))
                                {
                                    componentForProgressSetting = OmneoComponent.DeviceFirmware;
                                }
                            }

                            if (m_componentStatus[physicalDeviceId].ContainsKey(componentForProgressSetting) &&
                                m_componentProgress[physicalDeviceId][componentForProgressSetting] != progress)
                            {
                                m_componentProgress[physicalDeviceId][componentForProgressSetting] = progress;
                                Calculate();
                                m_bProgressChanged = true;
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Returns the roll-up Calculate last stored for the physical device, or Idle for an
            /// unknown id.
            /// </summary>
            public FirmwareUploadStatus GetPhysicalDeviceStatus(ulong physicalDeviceId)
            {
                FirmwareUploadStatus status = FirmwareUploadStatus.Idle;

                lock (m_physicalDeviceStatusLocker)
                {
                    if ((m_physicalDeviceStatus != null) && (m_physicalDeviceStatus.ContainsKey(physicalDeviceId)))
                    {
                        status = m_physicalDeviceStatus[physicalDeviceId];
                    }
                }

                return status;
            }

            /// <summary>
            /// Returns the stored connection status of the physical device, or Idle for an unknown
            /// id.
            /// </summary>
            public FirmwareUploadConnectionStatus GetPhysicalDeviceConnectionStatus(ulong physicalDeviceId)
            {
                FirmwareUploadConnectionStatus status = FirmwareUploadConnectionStatus.Idle;

                lock (m_deviceConnectionStatusLocker)
                {
                    if ((m_deviceConnectionStatus != null) && (m_deviceConnectionStatus.ContainsKey(physicalDeviceId)))
                    {
                        status = m_deviceConnectionStatus[physicalDeviceId];
                    }
                }

                return status;
            }

            /// <summary>
            /// Performs all status calculations on logical device and its physical devices
            /// </summary>
            private void Calculate()
            {
                // Counts component statuses per physical device and across the logical device, and
                // stores a status for each through CalculateTotalStatus. Progress is averaged over
                // the non-Idle components. AudioBlockController and DisplayController entries that
                // defer to DeviceFirmware stay Idle and are counted as Idle.
                lock (m_componentProgressLocker)
                lock (m_componentStatusLocker)
                {
                    // global variables
                    int logicalDeviceIdleCount = 0;
                    int logicalDeviceWaitingCount = 0;
                    int logicalDeviceActiveCount = 0;
                    int logicalDeviceFinishedCount = 0;
                    int logicalDeviceFailedCount = 0;
                    int logicalDeviceTotalComponents = 0;
                    int logicalDeviceTotalComponentsFinished = 0;
                    double logicalDeviceTotalProgress = 0.0;

                    foreach (ulong physicalDeviceId in m_componentStatus.Keys)
                    {
                        // local variables
                        int genericDeviceIdleCount = 0;
                        int genericDeviceWaitingCount = 0;
                        int genericDeviceActiveCount = 0;
                        int genericDeviceFinishedCount = 0;
                        int genericDeviceFailedCount = 0;
                        int genericDeviceTotalComponents = 0;

                        foreach (OmneoComponent component in m_componentStatus[physicalDeviceId].Keys)
                        {
                            FirmwareUploadStatus componentStatus = m_componentStatus[physicalDeviceId][component];

                            switch (componentStatus)
                            {
                                case FirmwareUploadStatus.Idle:
                                    logicalDeviceIdleCount++;
                                    genericDeviceIdleCount++;
                                    break;
                                case FirmwareUploadStatus.Waiting:
                                    logicalDeviceWaitingCount++;
                                    genericDeviceWaitingCount++;
                                    break;
                                case FirmwareUploadStatus.Active:
                                    logicalDeviceActiveCount++;
                                    genericDeviceActiveCount++;
                                    break;
                                case FirmwareUploadStatus.Finished:
                                    logicalDeviceFinishedCount++;
                                    genericDeviceFinishedCount++;
                                    break;
                                case FirmwareUploadStatus.Failed:
                                    logicalDeviceFailedCount++;
                                    genericDeviceFailedCount++;
                                    break;
                            }

                            logicalDeviceTotalComponents++;
                            genericDeviceTotalComponents++;

                            // Only non-Idle components add to progress. Example: components at
                            // Finished 100, Active 50 and one Idle give 150 over 2, so 75.
                            if (componentStatus != FirmwareUploadStatus.Idle)
                            {
                                logicalDeviceTotalComponentsFinished++;
                                logicalDeviceTotalProgress += m_componentProgress[physicalDeviceId][component];
                            }
                        }

                        lock (m_physicalDeviceStatusLocker)
                        {
                            m_physicalDeviceStatus[physicalDeviceId] = CalculateTotalStatus(genericDeviceIdleCount, genericDeviceWaitingCount, genericDeviceActiveCount, genericDeviceFinishedCount, genericDeviceFailedCount, genericDeviceTotalComponents);
                        }
                    }

                    m_logicalDeviceStatus = CalculateTotalStatus(logicalDeviceIdleCount, logicalDeviceWaitingCount, logicalDeviceActiveCount, logicalDeviceFinishedCount, logicalDeviceFailedCount, logicalDeviceTotalComponents);

                    // With no non-Idle component, progress goes back to 0.0.
                    if (logicalDeviceTotalComponentsFinished != 0)
                    {
                        if ((logicalDeviceTotalProgress / logicalDeviceTotalComponentsFinished + 1) > m_logicalDeviceProgress || (logicalDeviceTotalProgress / logicalDeviceTotalComponentsFinished) < m_logicalDeviceProgress)
                        {
                            // The average is truncated to a whole number: 201 over 2 gives 100,
                            // not 100.5.
                            m_logicalDeviceProgress = (int)(logicalDeviceTotalProgress / logicalDeviceTotalComponentsFinished);
                        }
                    }
                    else
                    {
                        m_logicalDeviceProgress = 0.0;
                    }
                }

                // The logical connection status can only grow here. Any physical value that
                // compares greater than the current one replaces it, by the enum's underlying
                // order.
                lock (m_deviceConnectionStatusLocker)
                {
                    foreach (FirmwareUploadConnectionStatus connectionStatus in m_deviceConnectionStatus.Values)
                    {
                        if (connectionStatus > m_logicalDeviceConnectionStatus)
                        {
                            m_logicalDeviceConnectionStatus = connectionStatus;
                        }
                    }
                }
            }

            /// <summary>
            /// Used to calculate overall upgrade status
            /// </summary>
            /// <param name="genericDeviceIdleCount">Count of components that are idle</param>
            /// <param name="genericDeviceWaitingCount">Count of components that are waiting</param>
            /// <param name="genericDeviceActiveCount">Count of components that are active</param>
            /// <param name="genericDeviceFinishedCount">Count of components that are finished</param>
            /// <param name="genericDeviceFailedCount">Count of components that are failed</param>
            /// <param name="genericDeviceTotalComponents">Total count of components</param>
            /// <returns>FirmwareUploadStatus</returns>
            private static FirmwareUploadStatus CalculateTotalStatus(int genericDeviceIdleCount, int genericDeviceWaitingCount, int genericDeviceActiveCount, int genericDeviceFinishedCount, int genericDeviceFailedCount, int genericDeviceTotalComponents)
            {
                // Rules are checked in order. All Idle gives Idle. Only Idle and Waiting gives
                // Waiting. Any Active, or some Finished or Failed together with Waiting, gives
                // Active. Only Finished and Idle gives Finished. Anything else gives Failed. Zero
                // components counts as all Idle.
                FirmwareUploadStatus returnStatus = FirmwareUploadStatus.Idle;

                if (genericDeviceIdleCount == genericDeviceTotalComponents)
                {
                    returnStatus = FirmwareUploadStatus.Idle;
                }
                else if (genericDeviceWaitingCount + genericDeviceIdleCount == genericDeviceTotalComponents)
                {
                    returnStatus = FirmwareUploadStatus.Waiting;
                }
                else if (genericDeviceActiveCount > 0 || ((genericDeviceFinishedCount + genericDeviceFailedCount > 0) && genericDeviceWaitingCount > 0))
                {
                    // Example: Finished, Waiting, Idle is not all Idle, and Waiting plus Idle is 2
                    // of 3. There is no Active, but Finished plus Failed is 1 and Waiting is 1, so
                    // the result is Active.
                    returnStatus = FirmwareUploadStatus.Active;
                }
                else if (genericDeviceFinishedCount + genericDeviceIdleCount == genericDeviceTotalComponents)
                {
                    // Example: Finished, Finished, Idle gives Finished plus Idle equal to 3 of 3,
                    // so Finished.
                    returnStatus = FirmwareUploadStatus.Finished;
                }
                else
                {
                    // Example: one Finished and one Failed, with nothing Waiting or Active,
                    // reaches here and gives Failed.
                    returnStatus = FirmwareUploadStatus.Failed;
                }

                return returnStatus;
            }
        }

        /// <summary>
        /// Immutable record of one progress update, queued by SetComponentProgress and applied in
        /// arrival order by the generator.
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
        #endregion //EventGenerator
    }
}
