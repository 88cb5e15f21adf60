namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Net;
    using System.Threading;
    using Ixdalin.Omneo.DataTypes;
    using Ixdalin.Omneo.Helpers;
    using Oca.HostInterface.Interfaces;
    using Oca.Occ.DataTypes.Framework;

    /// <summary>
    ///  Represents the 'FirmwareUploadController' class and provides members for instantiating this class
    /// </summary>
    /// 
    public sealed class FirmwareUploadController : BaseClass, IFirmwareUploadController
    {
        #region Constants
        /// <summary>
        /// Delay for thread join
        /// </summary>
        private const int THREAD_JOIN_TIMEOUT = 5000;
        /// <summary>
        /// The total limit on concurrent uploads. It is kept apart from the per-component limits in
        /// m_maximumConcurrentUploads, which come from each plugin.
        /// </summary>
        private int m_totalMaximumConcurrentUploads;
        #endregion

        #region Members
        /// <summary>
        /// List of all available uploaders with component type associated
        /// </summary>
        private Dictionary<OmneoComponent, Type> m_uploaders = new Dictionary<OmneoComponent, Type>();

        /// <summary>
        /// List with the maximum concurrent uploads of each type
        /// </summary>
        private Dictionary<OmneoComponent, uint> m_maximumConcurrentUploads = new Dictionary<OmneoComponent, uint>();

        /// <summary>
        /// List with all upload order of again to be uploaded images
        /// </summary>
        private List<OmneoComponent> m_uploadOrder;

        /// <summary>
        /// A queue containing all firmware image to be uploaded
        /// </summary>
        private BlockingQueue<Uploader> m_uploadQueue;

        /// <summary>
        /// A queue containing all firmware image uploaders to be disposed
        /// </summary>
        private BlockingQueue<Uploader> m_disposeQueue;

        /// <summary>
        /// List with all active uploaders
        /// </summary>
        private List<Uploader> m_activeUploads = new List<Uploader>();

        /// <summary>
        /// List with all active uploader host/ip addresses. Only one firmware is uploaded at the same time to the same host...
        /// </summary>
        private List<string> m_activeHosts = new List<string>();

        /// <summary>
        /// List with all active uploader component types. The maximum concurrent upload can be set independent for each component type.
        /// </summary>
        private Dictionary<OmneoComponent, uint> m_activeComponentTypes = new Dictionary<OmneoComponent, uint>();

        /// <summary>
        /// Synchronizes changes to the active uploads, active hosts and active component types
        /// </summary>
        private object m_activeUploadsLocker = new object();

        /// <summary>
        /// Semaphore that controls the number of concurrent uploads
        /// </summary>
        private Semaphore m_nrUploadingSemaphore;

        /// <summary>
        /// Controls whether the main thread runs or not
        /// </summary>
        private bool m_runUploadThread;
        
        /// <summary>
        /// Main thread for managing uploaders
        /// </summary>
        private Thread m_uploadThread;

        /// <summary>
        /// Controls whether the dispose thread runs or not
        /// </summary>
        private bool m_runDisposeThread;

        /// <summary>
        /// Thread that disposes unused uploaders
        /// </summary>
        private Thread m_disposeThread;

        /// <summary>
        /// Queue for events that need to be dispatched in a different thread context to avoid locking
        /// </summary>
        private BlockingQueue<BaseUploadEventArgs> m_notificationQueue;

        /// <summary>
        /// Controls whether the notification thread runs or not
        /// </summary>
        private bool m_runNotificationThread;

        /// <summary>
        /// Thread for dispatching events that need to be dispatched in a different thread context to avoid locking
        /// </summary>
        private Thread m_notificationThread;

        /// <summary>
        /// IP address of the host application
        /// </summary>
        private IPAddress m_localIPAddress;

        /// <summary>
        /// Firmware upload manager (service) used to get configuration parameters relevant to the image upload
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Directories with all the uploader plugins
        /// </summary>
        private ICollection<string> m_pluginDirectories;

        /// <summary>
        /// Firmware upload controller initialized or not
        /// </summary>
        private bool m_bInitialized;

        #endregion

        #region Events

        /// <summary>
        /// Upload status was changed for a separate uploader
        /// </summary>
        public event EventHandler<GUIUploadEventArgs> UploadStatus;

        /// <summary>
        /// Upload process has provided progress information
        /// </summary>
        public event EventHandler<GUIProgressEventArgs> UploadProgress;

        #endregion
        #region Properties

        /// <summary>
        /// Returns the list of supported components for this upload instance
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> SupportedComponents
        {
            get
            {
                var components = new List<OmneoComponent>();
                foreach (OmneoComponent omneoComponent in this.m_uploaders.Keys)
                {
                    components.Add(omneoComponent);
                }
                return new ReadOnlyCollection<OmneoComponent>(components);
            }
        }

        /// <summary>
        /// Maximum number of concurrent uploads that's supported by the host. This is
        /// useful if bandwidth to the upload devices is limited thus stalling the upload
        /// process.
        /// </summary>
        public int MaxConcurrentUploads
        {
            get
            {
                return this.m_totalMaximumConcurrentUploads;
            }
            set
            {
                // The limit can only change while nothing is uploading, because swapping the
                // semaphore drops permits held by running uploads.
                if (this.m_activeUploads.Count == 0)
                {
                    if (value <= 0)
                    {
                        throw new ArgumentOutOfRangeException("value");
                    }

                    // Closing the old semaphore while RunUploads waits on it ends that wait with
                    // an exception on the upload thread.
                    this.m_nrUploadingSemaphore.Close();
                    // One permit is taken at creation, probably because the upload thread is
                    // already waiting on the old semaphore: value 4 gives 3 free permits out of 4.
                    this.m_nrUploadingSemaphore = new Semaphore(value-1, value);
                    this.m_totalMaximumConcurrentUploads = value;
                }
                else
                {
                    throw new InvalidOperationException("Cannot change maximum concurrent uploads while uploads are active");
                }
            }
        }

        #endregion

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pluginDirectories">Paths to plugins</param>
        /// <param name="uploadOrder">Order in which image upload should be performed.</param>
        /// <param name="localIPAddress">IP address of host application</param>
        ///
        public FirmwareUploadController(ICollection<string> pluginDirectories, ICollection<OmneoComponent> uploadOrder, IPAddress localIPAddress)
        {
            this.m_pluginDirectories = pluginDirectories;
            this.m_localIPAddress = localIPAddress;
            this.m_uploadOrder = new List<OmneoComponent>(uploadOrder);
            this.m_bInitialized = false;
        }

        /// <summary>
        /// Initialize operation.
        /// </summary>
        /// <param name="maxConcurrent">Maximum number of concurrent uploads</param>
        public void Initialize(int maxConcurrent)
        {
            // A second Initialize call does not reload plugins or restart threads; it only changes
            // the concurrency limit, and that throws while uploads are active.
            if (!this.m_bInitialized)
            {
                this.LoadPlugins(this.m_pluginDirectories);

                // initializing members
                this.m_nrUploadingSemaphore = new Semaphore(maxConcurrent, maxConcurrent);
                this.m_totalMaximumConcurrentUploads = maxConcurrent;
                this.m_notificationQueue = new BlockingQueue<BaseUploadEventArgs>();
                this.m_notificationThread = new Thread(new ThreadStart(this.RunNotification));
                this.m_notificationThread.IsBackground = true;
                this.m_runNotificationThread = true;
                this.m_notificationThread.Name = "FirmwareUploadControllerNotificationThread";
                this.m_notificationThread.Start();

                this.m_disposeQueue = new BlockingQueue<Uploader>();
                this.m_disposeThread = new Thread(new ThreadStart(this.RunDispose));
                this.m_disposeThread.IsBackground = true;
                this.m_runDisposeThread = true;
                this.m_disposeThread.Name = "FirmwareUploadControllerDisposeThread";
                this.m_disposeThread.Start();

                this.m_uploadQueue = new BlockingQueue<Uploader>();
                this.m_uploadThread = new Thread(new ThreadStart(this.RunUploads));
                this.m_uploadThread.IsBackground = true;
                this.m_runUploadThread = true;
                this.m_uploadThread.Name = "FirmwareUploadControllerUploadThread";
                this.m_uploadThread.Start();

                this.m_bInitialized = true;
            }
            else
            {
                this.MaxConcurrentUploads = maxConcurrent;
            }
        }

        /// <summary>
        /// Stop all threads and uploads and release the resources.
        /// </summary>
        public void Teardown()
        {
            if (this.m_bInitialized)
            {
                Uploader toBeDisposed;
                try
                {
                    if (null != this.m_uploadQueue)
                    {
                        // Dequeue(0) drains anything already waiting without blocking; the
                        // InvalidOperationException catch covers a queue that is closed meanwhile.
                        toBeDisposed = this.m_uploadQueue.Dequeue(0);
                        while (null != toBeDisposed)
                        {
                            toBeDisposed.Dispose();
                            toBeDisposed = this.m_uploadQueue.Dequeue(0);
                        }
                    }
                }
                catch (InvalidOperationException) { }

                // The flag is cleared before the queue is closed, so the thread's blocked Dequeue
                // returns and the loop exits instead of waiting again.
                this.m_runUploadThread = false;
                if (null != this.m_uploadQueue)
                {
                    this.m_uploadQueue.Close();
                    this.m_uploadQueue = null;
                }
                if (this.m_uploadThread != null)
                {
                    // Threads that do not finish within five seconds are aborted, so Teardown
                    // never blocks for longer than the join timeouts plus the uploader stops.
                    if (!this.m_uploadThread.Join(THREAD_JOIN_TIMEOUT))
                    {
                        this.m_uploadThread.Abort();
                    }
                    this.m_uploadThread = null;
                }

                this.m_runDisposeThread = false;
                lock (this.m_activeUploadsLocker)
                {
                    if (null != this.m_disposeQueue)
                    {
                        this.m_disposeQueue.Close();
                        this.m_disposeQueue = null;
                    }
                }
                if (this.m_disposeThread != null)
                {
                    if (!this.m_disposeThread.Join(THREAD_JOIN_TIMEOUT))
                    {
                        this.m_disposeThread.Abort();
                    }
                    this.m_disposeThread = null;
                }

                if (m_activeUploads != null)
                {
                    List<Uploader> activeUploads = null;
                    lock (this.m_activeUploadsLocker)
                    {
                        // The snapshot is taken under the lock, but Stop and Dispose run outside
                        // it, because uploaders call back into UpdateUploadStatus and
                        // NotifyUploaderDone, which take the same lock.
                        activeUploads = new List<Uploader>(this.m_activeUploads);
                    }
                    if (activeUploads != null)
                    {
                        foreach (Uploader uploader in activeUploads)
                        {
                            if (!uploader.Stop(THREAD_JOIN_TIMEOUT))
                            {
                                uploader.Abort();
                            }
                            uploader.Dispose();
                        }
                    }
                }

                lock (this.m_activeUploadsLocker)
                {
                    if (this.m_activeUploads != null)
                    {
                        this.m_activeUploads.Clear();
                    }
                    if (this.m_activeComponentTypes != null)
                    {
                        this.m_activeComponentTypes.Clear();
                    }
                    if (this.m_activeHosts != null)
                    {
                       this.m_activeHosts.Clear();
                    }
                }

                // The notification thread stops last, so status events raised while uploads stop
                // can still be queued; once the queue is null, later Update calls would throw.
                this.m_runNotificationThread = false;
                if (null != this.m_notificationQueue)
                {
                    this.m_notificationQueue.Close();
                    this.m_notificationQueue = null;
                }
                if (this.m_notificationThread != null)
                {
                    if (!this.m_notificationThread.Join(THREAD_JOIN_TIMEOUT))
                    {
                        this.m_notificationThread.Abort();
                    }
                    this.m_notificationThread = null;
                }

                if (this.m_nrUploadingSemaphore != null)
                {
                    this.m_nrUploadingSemaphore.Close();
                    this.m_nrUploadingSemaphore = null;
                }

                this.m_bInitialized = false;
            }
        }

        /// <summary>
        /// Schedule upload into upload controller.
        /// </summary>
        /// <param name="secure">Secure flag for upload</param>
        /// <param name="images">Images to be uploaded</param>
        /// <param name="uploadOrder">Optional parameter for upload order. If not set the configured member value will be used</param> 
        /// <param name="currentVersion">Optional list of targets and versions for the targets. If set the formulas of the components will be recalculated with this input.</param>
        /// <returns>True if schdule was successful, false otherwise</returns>
        public bool ScheduleUpload(bool secure, Collection<FirmwareImageData> images, ReadOnlyCollection<OmneoComponent> uploadOrder, ReadOnlyDictionary<uint, ReadOnlyCollection<OcaVersion>> currentVersion)
        {
            if (images == null)
            {
                throw new ArgumentNullException("images");
            }
            
            bool ret = true;
            List<OmneoComponent> order = null;

            if ((uploadOrder != null) && (uploadOrder.Count > 0))
            {
                order = new List<OmneoComponent>(uploadOrder);
            }
            else
            {
                order = new List<OmneoComponent>(this.m_uploadOrder);
            }

            var uploaderToDoNotIgnoreUploadOrder = new Dictionary<IFirmwareImageUploader, ulong>();
            var ignoreUploadOrderUploader = new List<IFirmwareImageUploader>();
            var ignoreUploadOrderUploaderGroup = new Dictionary<OmneoComponent, List<IFirmwareImageUploader>>();
            foreach (FirmwareImageData image in images)
            {
                // A null host name throws here instead of being logged; only whitespace is
                // reported as an error.
                if (image.HostOrIPAddress.Trim().Length == 0)
                {
                    OcfHostInterface.LogError("No host name or IP address is given", new object[] { });
                    ret = false;
                }
                if (image.GetData() == null)
                {
                    OcfHostInterface.LogError("No data to upload given for component {0}", new object[] { image.Component });
                    ret = false;
                }
                // After the first error, ret stays false and the loop stops below, so one bad
                // image cancels the whole batch.
                if (ret && !this.m_uploaders.ContainsKey(image.Component))
                {
                    OcfHostInterface.LogError("Uploader for {0} not available", new object[] { image.Component });
                    ret = false;
                }
                IFirmwareImageUploader tmpUploader = null;
                if (ret)
                {
                    // A new instance of the plugin type is created for each image; registering a
                    // plugin keeps only its Type.
                    tmpUploader = Activator.CreateInstance(this.m_uploaders[image.Component]) as IFirmwareImageUploader;
                    if (tmpUploader == null)
                    {
                        OcfHostInterface.LogError("Uploader for {0} on host {1}:{2} could not be created", new object[] { image.Component, image.HostOrIPAddress, image.Port });
                        ret = false;
                    }
                }
                if (ret)
                {
                    tmpUploader.UseIpV6 = image.UseIPv6;
                    tmpUploader.HostOrIpAddress = image.HostOrIPAddress;
                    tmpUploader.Port = image.Port;
                    tmpUploader.LocalIPAddress = this.m_localIPAddress;
                    tmpUploader.Secure = secure;
                    tmpUploader.SetData(image.GetData(), image.Crc);

                    var managerUserUploader = tmpUploader as IFirmwareUploadManagerUser;
                    if (managerUserUploader != null)
                    {
                        managerUserUploader.SetFirmwareUploadManager(this.m_firmwareUploadManager);
                    }
                    var firmwareInformationUploader = tmpUploader as IFirmwareUploadFirmwareInformation;
                    if (firmwareInformationUploader != null)
                    {
                        firmwareInformationUploader.SetFirmwareUploadFirmwareInformation(image.Header, image.ComponentHeader, currentVersion);
                    }
                }

                if (ret)
                {
                    // Status and progress for earlier images in the batch are already queued even
                    // if a later image makes the schedule fail.
                    this.UpdateUploadStatus(tmpUploader, image.PhysicalDeviceId, FirmwareUploadStatus.WaitingForUpload);
                    this.UpdateUploadProgress(tmpUploader, image.PhysicalDeviceId, 0);
                }

                if (!ret)
                {
                    break;
                }
                // Components in the order list are grouped by type; the others go into a single
                // list that the Uploader treats as unordered.
                if (order.Contains(image.Component))
                {
                    if (ignoreUploadOrderUploaderGroup.ContainsKey(image.Component))
                    {
                        ignoreUploadOrderUploaderGroup[image.Component].Add(tmpUploader);
                    }
                    else
                    {
                        var groupList = new List<IFirmwareImageUploader>();
                        groupList.Add(tmpUploader);
                        ignoreUploadOrderUploaderGroup.Add(image.Component, groupList);
                    }
                }
                else
                {
                    // uploaderToDoNotIgnoreUploadOrder maps every uploader to its physical device
                    // id; it throws if the same uploader instance is added twice.
                    ignoreUploadOrderUploader.Add(tmpUploader);
                }

                // Always add uploader - maybe an entry is modified
                uploaderToDoNotIgnoreUploadOrder.Add(tmpUploader, image.PhysicalDeviceId);
            }

            // With an empty image list nothing is queued and true is returned.
            if (ignoreUploadOrderUploader.Count > 0 || ignoreUploadOrderUploaderGroup.Count > 0)
            {
                // All images of one call are placed in a single Uploader, which takes one
                // semaphore permit when it starts.
                if (ret)
                {
                    // No errors, enqueue for execution
                    this.m_uploadQueue.Enqueue(new Uploader(this, uploaderToDoNotIgnoreUploadOrder, order, ignoreUploadOrderUploader, ignoreUploadOrderUploaderGroup));
                    // Uploader is started in the upload thread for controlled upload of all custom-coded Uploaders...
                }
                else
                {
                    // Errors, dispose all
                    foreach (IFirmwareImageUploader tmpUploader in ignoreUploadOrderUploader)
                    {
                        // On error the uploaders created so far are disposed. The uploader that
                        // caused the failure was never added to these lists.
                        tmpUploader.Dispose();
                    }
                    ignoreUploadOrderUploader.Clear();

                    foreach (List<IFirmwareImageUploader> list in ignoreUploadOrderUploaderGroup.Values)
                    {
                        foreach (IFirmwareImageUploader tmpUploader in list)
                        {
                            tmpUploader.Dispose();
                        }
                    }
                    ignoreUploadOrderUploaderGroup.Clear();
                }
            }
                
            return ret;
        }

        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            this.m_firmwareUploadManager = firmwareUploadManager;
        }

        /// <summary>
        /// Teardown runs before the base dispose; the finally block makes sure the base still runs
        /// if Teardown throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                this.Teardown();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Update upload status for an uploader
        /// </summary>
        /// <param name="uploader">Preferred uploader</param>
        /// <param name="physicalDeviceId">Physical device id of the uploader</param>
        /// <param name="status">New status</param>
        internal void UpdateUploadStatus(IFirmwareImageUploader uploader, ulong physicalDeviceId, FirmwareUploadStatus status)
        {
            OcfHostInterface.LogInfo("Uploader for {0} on {1}:{2} is now {3}", new object[] { uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, status });
            // Release resources so that another uploader can be running for this host, for this component
            // (also after a failed upload: else the host stays taken and the device's next components never start)
            if (FirmwareUploadStatus.Idle == status || FirmwareUploadStatus.Done == status || FirmwareUploadStatus.Failed == status)
            {
                lock (this.m_activeUploadsLocker)
                {
                    this.m_activeHosts.Remove(uploader.HostOrIpAddress);
                    if (this.m_activeComponentTypes.ContainsKey((OmneoComponent)uploader.ComponentType))
                    {
                        // The counter is only decremented, and it is a uint, so an extra Idle or
                        // Done for an uploader that never started would wrap it to a very large
                        // value.
                        this.m_activeComponentTypes[(OmneoComponent)uploader.ComponentType]--;
                    }
                }
            }

            // Events are queued rather than raised here, so handlers do not run while an uploader
            // thread holds its own locks.
            this.m_notificationQueue.Enqueue(new GUIUploadEventArgs(uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, status, physicalDeviceId));
        }

        /// <summary>
        /// Update upload progress for an uploader
        /// </summary>
        /// <param name="uploader">Preferred uploader</param>
        /// <param name="physicalDeviceId">Physical device id of the uploader</param>
        /// <param name="progress">New progress</param>
        internal void UpdateUploadProgress(IFirmwareImageUploader uploader, ulong physicalDeviceId, double progress)
        {
            this.m_notificationQueue.Enqueue(new GUIProgressEventArgs(uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, progress, physicalDeviceId));
        }

        /// <summary>
        /// Notify controller that uploader is done with it's scheduled upload
        /// </summary>
        /// <param name="uploader">The uploader that is done</param>
        internal void NotifyUploaderDone(Uploader uploader)
        {
            lock (this.m_activeUploadsLocker)
            {
                if (this.m_activeUploads != null)
                {
                    // Removal and the enqueue for disposal happen under one lock, so Teardown's
                    // snapshot never contains an uploader that is also queued for disposal.
                    this.m_activeUploads.Remove(uploader);
                }

                if (null != this.m_disposeQueue)
                {
                    this.m_disposeQueue.Enqueue(uploader);
                }
            }

            if (null != this.m_nrUploadingSemaphore)
            {
                // The permit is released outside the lock so the upload thread can continue at
                // once.
                this.m_nrUploadingSemaphore.Release();
            }
        }

        /// <summary>
        /// Check if an uploader is allowed to run.
        /// Single upload per host and maximum uploads per component are checked here.
        /// </summary>
        /// <param name="uploader">Uploader to check</param>
        /// <returns>True if uploader is allowed to run, false otherwise</returns>
        internal bool CanStart(IFirmwareImageUploader uploader)
        {
            lock (this.m_activeUploadsLocker)
            {
                bool allowStart = true;
                // Only one upload per host at a time; the host is compared as the exact string, so
                // a host name and its IP address count as different hosts.
                if (this.m_activeHosts.Contains(uploader.HostOrIpAddress))
                {
                    allowStart = false;
                }
                // The limit is looked up by component type; a type without a plugin entry throws
                // KeyNotFoundException here once it has an active count.
                if (this.m_activeComponentTypes.ContainsKey((OmneoComponent)uploader.ComponentType) && (this.m_activeComponentTypes[(OmneoComponent)uploader.ComponentType] >= this.m_maximumConcurrentUploads[(OmneoComponent)uploader.ComponentType]))
                {
                    allowStart = false;
                }
                // Checking and reserving happen under one lock, so two uploaders cannot both pass
                // the check for the last free slot.
                if (allowStart)
                {
                    this.m_activeHosts.Add(uploader.HostOrIpAddress);
                    if (this.m_activeComponentTypes.ContainsKey((OmneoComponent)uploader.ComponentType))
                    {
                        this.m_activeComponentTypes[(OmneoComponent)uploader.ComponentType]++;
                    }
                    else
                    {
                        this.m_activeComponentTypes.Add((OmneoComponent)uploader.ComponentType, 1);
                    }
                }

                return allowStart;
            }
        }

        #region Private Thread Functions
        /// <summary>
        /// Search all plugins for firmware image uploaders 
        /// </summary>
        /// <param name="pluginDirectories">List with paths to the plugins</param>
        private void LoadPlugins (ICollection<string> pluginDirectories)
        {
            this.m_uploaders.Clear();
            this.m_maximumConcurrentUploads.Clear();
            
            foreach(string pluginPath in pluginDirectories)
            {
                try
                {
                    foreach(string file in System.IO.Directory.GetFiles(pluginPath, "*.dll"))
                    {
                        try
                        {
                            foreach(Type t in System.Reflection.Assembly.LoadFile(new System.IO.FileInfo(file).FullName).GetTypes())
                            {
                                // The interface is matched by name only, so a same-named interface
                                // from another assembly also matches; the "as" cast below then
                                // gives null.
                                Type interfaceType = t.GetInterface(typeof(IFirmwareImageUploader).Name);
                                if(null != interfaceType)
                                {
                                    try
                                    {
                                        IFirmwareImageUploader uploader = Activator.CreateInstance(t) as IFirmwareImageUploader;
                                        if (null == uploader)
                                        {
                                            OcfHostInterface.LogWarning("Class {0} does not implement the expected uploader interface", new object[] { t.Name });
                                            continue;
                                        }
                                        // The first plugin found for a component type is kept;
                                        // later ones are only logged. The result depends on the
                                        // order of directories and files.
                                        if(!this.m_uploaders.ContainsKey((OmneoComponent)uploader.ComponentType))
                                        {
                                            this.m_uploaders.Add((OmneoComponent)uploader.ComponentType, t);
                                            this.m_maximumConcurrentUploads.Add((OmneoComponent)uploader.ComponentType, (uint)uploader.MaximumConcurrentUploads);
                                            OcfHostInterface.LogInfo("Found uploader for type {0} in '{1}'", new object[] { uploader.ComponentType, file });
                                        }
                                        else
                                        {
                                            OcfHostInterface.LogWarning("Uploader for type {0} already registered; registered class: {1}; assembly: '{2}'", new object[] { uploader.ComponentType, this.m_uploaders[(OmneoComponent)uploader.ComponentType].Name, this.m_uploaders[(OmneoComponent)uploader.ComponentType].Assembly.CodeBase });
                                        }

                                        // The instance is created only to read ComponentType and
                                        // MaximumConcurrentUploads and is disposed right away.
                                        uploader.Dispose();
                                    }
                                    catch(MissingMethodException mme)
                                    {
                                        OcfHostInterface.LogError("Class {0} cannot be instantiated. {1}", new object[] { t.Name, mme.Message });
                                    }
                                }
                            }
                            
                        }
                        catch(BadImageFormatException)
                        {
                            // Intentionally ignored !
                            OcfHostInterface.LogWarning("Ignored {0}. This is not a .NET assembly.", new object[] { file });
                        }
                        catch(System.Reflection.ReflectionTypeLoadException)
                        {
                            OcfHostInterface.LogWarning("Cannot load types from {0}", new object[] { file });
                        }
                        catch(System.NotSupportedException)
                        {
                            OcfHostInterface.LogWarning("Failed to load {0}", new object[] { file });
                        }
                        catch(System.TypeLoadException)
                        {
                            OcfHostInterface.LogWarning("Cannot load types from {0}", new object[] { file });
                        }
                        catch(System.IO.FileNotFoundException)
                        {
                            OcfHostInterface.LogWarning("Failed to load {0}", new object[] { file });
                        }
                    }
                }
                catch(System.IO.DirectoryNotFoundException)
                {
                    OcfHostInterface.LogError("Directory '{0}' not found", new object[] { pluginPath });
                }
                catch(ArgumentException)
                {
                    OcfHostInterface.LogError("Directory '{0}' illegal", new object[] { pluginPath });
                }
            }
        }

        private void RunUploads()
        {
            while(this.m_runUploadThread)
            {
                // A permit is taken before dequeuing, so at most the configured number of
                // Uploaders run at once.
                this.m_nrUploadingSemaphore.WaitOne();
                
                Uploader uploader = null;
                
                try
                {
                    // If the dequeue ends with null on close, the permit taken above is not given
                    // back.
                    BlockingQueue<Uploader> uploadQueue = this.m_uploadQueue;
                    if (null != uploadQueue)
                    {
                        uploader = uploadQueue.Dequeue();
                    }
                }
                catch(InvalidOperationException)
                {
                    uploader = null;
                }

                if (uploader != null)
                {
                    lock (this.m_activeUploadsLocker)
                    {
                        this.m_activeUploads.Add(uploader);
                    }
                    uploader.Start();
                }
                // else timeout / queue was closed
            }
        }

        private void RunDispose()
        {
            while(this.m_runDisposeThread)
            {
                Uploader uploader = null;
                try
                {
                    uploader = this.m_disposeQueue.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    uploader = null;
                }

                if (uploader != null)
                {
                    uploader.Dispose();
                }
                // else timeout / queue was closed
            }
        }

        private void RunNotification()
        {
            while(this.m_runNotificationThread)
            {
                BaseUploadEventArgs e = null;
                try
                {
                    e = this.m_notificationQueue.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    e = null;
                }
                
                // Only InvalidOperationException from handlers is caught; any other exception ends
                // the notification thread.
                try
                {
                    if (e != null)
                    {
                        GUIUploadEventArgs uploadEvent = e as GUIUploadEventArgs;
                        GUIProgressEventArgs progressEvent = e as GUIProgressEventArgs;
                        
                        if (uploadEvent != null)
                        {
                            // The handler is read once, so a subscriber removed meanwhile
                            // leaves no null delegate to call.
                            this.UploadStatus?.Invoke(this, uploadEvent);
                        }
                        else if (progressEvent != null)
                        {
                            this.UploadProgress?.Invoke(this, progressEvent);
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Unknown event type ({0}) received for notification", new object[] { e.GetType().Name });
                        }
                    }
                    // else timeout / queue was closed
                }
                catch (InvalidOperationException ex)
                {
                    OcfHostInterface.LogWarning("Error in dispatching GUI events {0} {1} {2}", new object[] { ex.Message, ex.Source, ex.StackTrace });
                }
            }
        }
        #endregion
    }
}
