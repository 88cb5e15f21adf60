using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Net;
using System.Reflection;
using System.Threading;
using Ixdalin.Omneo.Helpers;
using Oca.HostInterface.Interfaces;
using Ixdalin.Omneo.DataTypes;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Implementation of IFirmwareUploadController. Manages all concurrent software uploads and allows for event notification.
    /// </summary>
    public sealed class FirmwareUploadController : BaseClass, IFirmwareUploadController
    {
        /// <summary>
        /// Timeout for Thread.Join to make sure that no thread goes unclean when it has timed out to join
        /// </summary>
        private const int THREAD_JOIN_TIMEOUT = 5000;

        /// <summary>
        /// List of available plugin assemblies with their uploaders.
        /// </summary>
        private Dictionary<OmneoComponent, Type> m_uploaders = new Dictionary<OmneoComponent, Type>();

        /// <summary>
        /// List of maximum concurrent uploads allowed per component type
        /// </summary>
        private Dictionary<OmneoComponent, uint> m_maximumConcurrentUploads = new Dictionary<OmneoComponent, uint>();

        /// <summary>
        /// List of active software uploads.
        /// </summary>
        private List<Uploader> m_activeUploads = new List<Uploader>();

        /// <summary>
        /// List of active hosts for synchronization of Uploaders.
        /// </summary>
        private List<string> m_activeHosts = new List<string>();

        /// <summary>
        /// List of active OmneoComponent for synchronization of Uploaders.
        /// </summary>
        private Dictionary<OmneoComponent, uint> m_activeComponentTypes = new Dictionary<OmneoComponent, uint>();

        /// <summary>
        /// List of firmware uploaders scheduled for execution.
        /// </summary>
        private List<OmneoComponent> m_uploadOrder;

        /// <summary>
        /// Queue of firmware uploaders.
        /// </summary>
        private BlockingQueue<Uploader> m_uploadQueue;

        /// <summary>
        /// Queue to allow for parallel disposing operations without blocking the upload thread
        /// or having to create a thread for every uploader.
        /// </summary>
        private BlockingQueue<Uploader> m_disposeQueue;

        /// <summary>
        /// Internal counter for concurrent uploads.
        /// </summary>
        private Semaphore m_nrUploadingSemaphore;

        /// <summary>
        /// Event controller that manages upload status notifications.
        /// </summary>
        public event EventHandler<GUIUploadEventArgs> UploadStatus;

        /// <summary>
        /// Event controller that manages upload progress notifications.
        /// </summary>
        public event EventHandler<GUIProgressEventArgs> UploadProgress;

        /// <summary>
        /// Flag for the upload thread to run on.
        /// </summary>
        private bool m_runUploadThread;

        /// <summary>
        /// Thread that starts checks for the start order of firmware uploaders.
        /// </summary>
        private Thread m_uploadThread;

        /// <summary>
        /// Flag for the dispose thread to run on
        /// </summary>
        private bool m_runDisposeThread;

        /// <summary>
        /// Thread that disposes any uploader that finished
        /// </summary>
        private Thread m_disposeThread;

        /// <summary>
        /// Queue for notification events
        /// </summary>
        private BlockingQueue<BaseUploadEventArgs> m_notificationQueue;

        /// <summary>
        /// Flag to run the notification thread on.
        /// </summary>
        private bool m_runNotificationThread;

        /// <summary>
        /// Thread for asynchronous notification of event subscribers.
        /// </summary>
        private Thread m_notificationThread;

        /// <summary>
        /// IP address of the host that runs the firmware uploader.
        /// </summary>
        private IPAddress m_localIPAddress;

        /// <summary>
        /// Optional firmware upload manager.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Directories to scan for plugins.
        /// </summary>
        private ICollection<string> m_pluginDirectories;

        /// <summary>
        /// A value indicating whether FirmwareUploadController have been initialized.
        /// Needed for implementing IDisposable pattern.
        /// </summary>
        private bool m_bInitialized;

        ///<summary>
        /// Object to synchronize dictionary and queue access
        ///</summary>
        private object m_activeUploadsLocker = new object();

        /// <summary>
        /// Creates a new FirmwareUploadController.
        /// </summary>
        /// <param name="pluginDirectories">Directories to scan for firmware uploader plugins.</param>
        /// <param name="uploadOrder">Order that firmware uploaders will be scheduled for execution.</param>
        /// <param name="localIPAddress">IP address of the host that runs the firmware uploader.</param>
        public FirmwareUploadController(ICollection<string> pluginDirectories, ICollection<OmneoComponent> uploadOrder, IPAddress localIPAddress)
        {
            m_pluginDirectories = pluginDirectories;
            m_localIPAddress = localIPAddress;
            m_uploadOrder = new List<OmneoComponent>(uploadOrder);
            m_bInitialized = false;
        }

        /// <summary>
        /// Returns all firmware uploader plugins.
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> SupportedComponents
        {
            get
            {
                var list = new List<OmneoComponent>();
                foreach (var kvp in m_uploaders)
                {
                    list.Add(kvp.Key);
                }

                return new ReadOnlyCollection<OmneoComponent>(list);
            }
        }

        /// <summary>
        /// Set the number of concurrent uploads. If there are active uploads, the value
        /// will not be stored and upload concurrency won't be changed.
        /// </summary>
        public int MaxConcurrentUploads
        {
            set
            {
                // Only the active upload count is checked; uploads still waiting in the queue do
                // not block the change.
                if (m_activeUploads.Count == 0)
                {
                    if (value <= 0)
                    {
                        throw new ArgumentOutOfRangeException("value");
                    }

                    // Closing the old semaphore while RunUploads waits on it, or before a running
                    // uploader releases it, can make those calls fail.
                    m_nrUploadingSemaphore.Close();

                    // One slot is taken up front, e.g. value 3 gives 2 free slots, unlike
                    // Initialize, which starts with all maxConcurrent slots free.
                    m_nrUploadingSemaphore = new Semaphore(value - 1, value);
                }
                else
                {
                    throw new InvalidOperationException("Cannot change maximum concurrent uploads while uploads are active");
                }
            }
        }

        /// <summary>
        /// Initialize the object
        /// </summary>
        /// <param name="maxConcurrent">The upper limit of concurrent uploads</param>
        public void Initialize(int maxConcurrent)
        {
            // A second call does not reload plugins or restart threads; it only changes the
            // concurrency limit, and that throws while uploads are active.
            if (!m_bInitialized)
            {
                //Load software plugin uploaders
                LoadPlugins(m_pluginDirectories);

                //Initialize semaphore
                m_nrUploadingSemaphore = new Semaphore(maxConcurrent, maxConcurrent);

                //Prepare the notification events
                m_notificationQueue = new BlockingQueue<BaseUploadEventArgs>();
                // The notification and dispose threads start before the upload thread, so the
                // queues that uploaders report to already exist when the first upload runs.
                m_notificationThread = new Thread(RunNotification);
                m_notificationThread.IsBackground = true;
                m_runNotificationThread = true;
                m_notificationThread.Name = "FirmwareUploadControllerNotificationThread";
                m_notificationThread.Start();

                //Prepare dispose queue and thread
                m_disposeQueue = new BlockingQueue<Uploader>();
                m_disposeThread = new Thread(RunDispose);
                m_disposeThread.IsBackground = true;
                m_runDisposeThread = true;
                m_disposeThread.Name = "FirmwareUploadControllerDisposeThread";
                m_disposeThread.Start();

                //Prepare the upload queue
                m_uploadQueue = new BlockingQueue<Uploader>();
                m_uploadThread = new Thread(RunUploads);
                m_uploadThread.IsBackground = true;
                m_runUploadThread = true;
                m_uploadThread.Name = "FirmwareUploadControllerUploadThread";
                m_uploadThread.Start();

                m_bInitialized = true;
            }
            else
            {
                MaxConcurrentUploads = maxConcurrent;
            }
        }

        /// <summary>
        /// Teardown the object, will stop all uploaders and disposes all resources needed
        /// </summary>
        public void Teardown()
        {
            if (m_bInitialized)
            {
                //Teardown upload thread before dispose thread to ensure that no more dispose objects are being queued for disposal
                try
                {
                    if (m_uploadQueue != null)
                    {
                        // A timeout of 0 takes queued uploaders without blocking, so ones that
                        // never started are disposed instead of started during teardown.
                        Uploader uploader = m_uploadQueue.Dequeue(0);
                        while (uploader != null)
                        {
                            uploader.Dispose();
                            uploader = m_uploadQueue.Dequeue(0);
                        }
                    }
                }
                catch (InvalidOperationException)
                {
                    // Queue was teared down; this exception is the way to break waiting on an empty queue
                }

                //Exit upload thread loop before closing the queue to prevent from the main thread accessing a closed queue
                m_runUploadThread = false;

                //Teardown upload queue
                if (m_uploadQueue != null)
                {
                    m_uploadQueue.Close();
                    m_uploadQueue = null;
                }

                //Teardown upload thread
                if (m_uploadThread != null)
                {
                    // The upload thread may still be blocked in WaitOne on the semaphore rather
                    // than in Dequeue; in that case closing the queue does not wake it and the
                    // join times out.
                    if (!m_uploadThread.Join(THREAD_JOIN_TIMEOUT))
                    {
                        // ReSharper disable once CSharpWarnings::CS0618
                        // this should never occur as due to the queue close and the synchronization method in the consumer thread Join should never timeout
                        m_uploadThread.Abort();
                    }

                    m_uploadThread = null;
                }

                //Exit dispose thread loop before closing the queue to prevent from the main thread accessing a closed queue
                m_runDisposeThread = false;

                //Teardown dispose queue
                lock (m_activeUploadsLocker)
                {
                    if (m_disposeQueue != null)
                    {
                        m_disposeQueue.Close();
                        m_disposeQueue = null;
                    }
                }

                //Teardown dispose thread
                if (m_disposeThread != null)
                {
                    if (!m_disposeThread.Join(THREAD_JOIN_TIMEOUT))
                    {
                        // ReSharper disable once CSharpWarnings::CS0618
                        // this should never occur as due to the queue close and the synchronization method in the consumer thread Join should never timeout
                        m_disposeThread.Abort();
                    }

                    m_disposeThread = null;
                }

                // Stop and dispose uploaders that are still running
                // Create a copy of the list to allow for modification of the queue
                //  The Uploaders are removing themselves from the queue when they are finished
                if (m_activeUploads != null)
                {
                    List<Uploader> uploadListCopy = null;
                    lock (m_activeUploadsLocker)
                    {
                        // A copy is taken because finishing uploaders remove themselves from
                        // m_activeUploads through NotifyUploaderDone.
                        uploadListCopy = new List<Uploader>(m_activeUploads);
                    }

                    if (null != uploadListCopy)
                    {
                        foreach (Uploader uploader in uploadListCopy)
                        {
                            // Stop gets the same 5000 ms limit as the thread joins; Abort is the
                            // fallback, and Dispose runs either way.
                            if (!uploader.Stop(THREAD_JOIN_TIMEOUT))
                            {
                                // Abort thread if it does not shutdown in time
                                uploader.Abort();
                            }

                            uploader.Dispose();
                        }
                    }
                }

                lock (m_activeUploadsLocker)
                {
                    if (m_activeUploads != null)
                    {
                        m_activeUploads.Clear();
                    }

                    if (m_activeComponentTypes != null)
                    {
                        m_activeComponentTypes.Clear();
                    }

                    if (m_activeHosts != null)
                    {
                        m_activeHosts.Clear();
                    }
                }

                //Exit notification thread loop before closing the queue to prevent from the main thread accessing a closed queue
                m_runNotificationThread = false;

                //Teardown notification queue
                if (m_notificationQueue != null)
                {
                    m_notificationQueue.Close();
                    m_notificationQueue = null;
                }


                //Teardown notification thread
                if (m_notificationThread != null)
                {
                    if (!m_notificationThread.Join(THREAD_JOIN_TIMEOUT))
                    {
                        // ReSharper disable once CSharpWarnings::CS0618
                        // this should never occur as due to the queue close and the synchronization method in the consumer thread Join should never timeout
                        m_notificationThread.Abort();
                    }
                    m_notificationThread = null;
                }

                //Teardown semaphore
                if (m_nrUploadingSemaphore != null)
                {
                    // Closed last because NotifyUploaderDone releases it when an uploader ends; it
                    // checks for null, but a release between Close and null can still fail.
                    m_nrUploadingSemaphore.Close();
                    m_nrUploadingSemaphore = null;
                }

                m_bInitialized = false;
            }
        }

        /// <summary>
        /// Queue a firmware update with the given coordinates and additional option.
        /// </summary>
        /// <param name="secure">Secure device update. Set to true for optimal software upload with secure updatable devices.</param>
        /// <param name="images">Firmware images storing firmware data with coordinates.</param>
        /// <param name="uploadOrder">Upload order of the queue.</param>
        /// <returns>False if the upload was given wrong parameters, true otherwise.</returns>
        public bool ScheduleUpload(bool secure, Collection<FirmwareImageData> images, ReadOnlyCollection<OmneoComponent> uploadOrder)
        {
            Boolean ret = true;
            List<OmneoComponent> order = null;

            // An empty or null order given by the caller falls back to the order set in the
            // constructor.
            if (uploadOrder != null && uploadOrder.Count > 0)
            {
                order = new List<OmneoComponent>(uploadOrder);
            }
            else
            {
                order = new List<OmneoComponent>(m_uploadOrder);
            }

            // Prepare a list for uploads to process.
            Dictionary<IFirmwareImageUploader, ulong> uploads = new Dictionary<IFirmwareImageUploader, ulong>();
            List<IFirmwareImageUploader> nonOrderedUploaders = new List<IFirmwareImageUploader>();
            Dictionary<OmneoComponent, List<IFirmwareImageUploader>> orderedUploaders = new Dictionary<OmneoComponent, List<IFirmwareImageUploader>>();

            // Scan for possible errors
            foreach (FirmwareImageData image in images)
            {
                // Checks continue after a failure so each problem with this image is logged, but
                // the loop breaks after this image, so later images are not checked.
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

                // The lookup and creation below run only when the earlier checks passed, so a
                // missing image is not followed by an uploader being created.
                if (ret && !m_uploaders.ContainsKey(image.Component))
                {
                    OcfHostInterface.LogError("Uploader for {0} not available", new object[] { image.Component });
                    ret = false;
                }

                IFirmwareImageUploader uploader = null;
                if (ret)
                {
                    uploader = Activator.CreateInstance(m_uploaders[image.Component]) as IFirmwareImageUploader;
                    if (uploader == null)
                    {
                        OcfHostInterface.LogError("Uploader for {0} on host {1}:{2} could not be created", new object[] { image.Component, image.HostOrIPAddress, image.Port });
                        ret = false;
                    }
                }

                if (ret)
                {
                    uploader.UseIpV6 = image.UseIPv6;
                    uploader.HostOrIpAddress = image.HostOrIPAddress;
                    uploader.Port = image.Port;
                    uploader.LocalIPAddress = m_localIPAddress;
                    uploader.Secure = secure;
                    // Properties are set before the first status event because the notification
                    // and log use ComponentType, host and port.
                    uploader.SetData(image.GetData(), image.Crc);

                    IFirmwareUploadManagerUser firmwareUploadMangerUser = uploader as IFirmwareUploadManagerUser;
                    if (firmwareUploadMangerUser != null)
                    {
                        firmwareUploadMangerUser.SetFirmwareUploadManager(m_firmwareUploadManager);
                    }
                }

                if (ret)
                {
                    // The Waiting event is sent when the image is accepted, before the whole batch
                    // is known to be valid.
                    UpdateUploadStatus(uploader, image.PhysicalDeviceId, FirmwareUploadStatus.Waiting);
                    UpdateUploadProgress(uploader, image.PhysicalDeviceId, 0);
                }
                else
                {
                    // An uploader that failed to be created was never added to the lists, so the
                    // dispose step below only sees fully set up uploaders.
                    break;
                }

                // Components not in the order list are kept apart as unordered uploads; the
                // Uploader receives both groups and the order.
                if (order.Contains(image.Component))
                {
                    if (orderedUploaders.ContainsKey(image.Component))
                    {
                        orderedUploaders[image.Component].Add(uploader);
                    }
                    else
                    {
                        List<IFirmwareImageUploader> oUploaders = new List<IFirmwareImageUploader>();
                        oUploaders.Add(uploader);
                        orderedUploaders.Add(image.Component, oUploaders);
                    }
                }
                else
                {
                    nonOrderedUploaders.Add(uploader);
                }

                // The uploader is the key, each instance being new, so several images for the same
                // device id do not collide.
                uploads.Add(uploader, image.PhysicalDeviceId);
            }

            // An empty image list or a failure on the first image leaves both lists empty, so
            // nothing is queued or disposed.
            if (nonOrderedUploaders.Count > 0 || orderedUploaders.Count > 0)
            {
                // The batch is queued as one Uploader and takes one semaphore slot, however many
                // images it holds.
                if (ret)
                {
                    // Create the effective uploads
                    m_uploadQueue.Enqueue(new Uploader(this, uploads, order, nonOrderedUploaders, orderedUploaders));
                }
                else
                {
                    // Dispose the uplaods and exit
                    foreach (IFirmwareImageUploader uploader in nonOrderedUploaders)
                    {
                        ((IDisposable)uploader).Dispose();
                    }
                    nonOrderedUploaders.Clear();

                    foreach (List<IFirmwareImageUploader> collec in orderedUploaders.Values)
                    {
                        foreach (IFirmwareImageUploader uploader in collec)
                        {
                            ((IDisposable)uploader).Dispose();
                        }
                    }
                    orderedUploaders.Clear();
                }
            }

            return ret;
        }

        /// <summary>
        /// Set a FirmwareUploadManager object.
        /// </summary>
        /// <param name="firmwareUploadManager">Set a FirmwareUploadManager object</param>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }

        /// <summary>
        /// Handle disposing of FirmwareUploadController class resources.
        /// </summary>
        /// <param name="disposing">Determines if resources are being disposed.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Tear down the threads and free the semaphore
                Teardown();
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Update the status of a software upload with optional extra information.
        /// </summary>
        /// <param name="uploader">Firmware uploader object.</param>
        /// <param name="physicalDeviceId">Physical device Id.</param>
        /// <param name="status">Status of the active upload.</param>
        internal void UpdateUploadStatus(IFirmwareImageUploader uploader, ulong physicalDeviceId, FirmwareUploadStatus status)
        {
            // ComponentType is cast through ushort to OmneoComponent, the same key form used for
            // m_uploaders and the concurrency maps.
            OcfHostInterface.LogInfo("Uploader for {0} on {1}:{2} is now {3}", new object[] { (OmneoComponent)(ushort)uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, status.ToString() });

            // Only final states release the host and type slot that CanStart took; any other
            // status keeps them held.
            if ((status == FirmwareUploadStatus.Failed) || (status == FirmwareUploadStatus.Finished))
            {
                lock (m_activeUploadsLocker)
                {
                    // One host entry is removed; CanStart never adds the same host twice, so
                    // removing one entry frees the host.
                    m_activeHosts.Remove(uploader.HostOrIpAddress);
                    if (m_activeComponentTypes.ContainsKey((OmneoComponent)(ushort)uploader.ComponentType))
                    {
                        m_activeComponentTypes[(OmneoComponent)(ushort)uploader.ComponentType] = m_activeComponentTypes[(OmneoComponent)(ushort)uploader.ComponentType] - 1;
                    }
                }
            }

            // Events go through the queue so listener code runs on the notification thread, not on
            // the uploader's thread.
            m_notificationQueue.Enqueue(new GUIUploadEventArgs(uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, status, physicalDeviceId));
        }

        /// <summary>
        /// Update the progress of a software upload with optional extra information.
        /// </summary>
        /// <param name="uploader">Firmware uploader object.</param>
        /// <param name="physicalDeviceId">Physical device Id.</param>
        /// <param name="progress">Progress of the active upload.</param>
        internal void UpdateUploadProgress(IFirmwareImageUploader uploader, ulong physicalDeviceId, double progress)
        {
            m_notificationQueue.Enqueue(new GUIProgressEventArgs(uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, progress, physicalDeviceId));
        }

        /// <summary>
        /// Notify that an uploader has finished and can be disposed.
        /// </summary>
        /// <param name="uploader">Done uploader.</param>
        internal void NotifyUploaderDone(Uploader uploader)
        {
            // Monitor.Enter with a ref flag makes sure the lock is released only if it was really
            // taken, even if Enter throws.
            bool locked = false;
            try
            {
                Monitor.Enter(m_activeUploadsLocker, ref locked);
                if (m_disposeQueue != null)
                {
                    m_activeUploads.Remove(uploader);
                    // Queued for disposal on the dispose thread so the uploader's own thread does not
                    // dispose itself.
                    m_disposeQueue.Enqueue(uploader);
                }
            }
            finally
            {
                if (locked)
                {
                    Monitor.Exit(m_activeUploadsLocker);
                }
            }

            // The slot is released outside the lock; RunUploads can then take the next batch. The
            // semaphore is null after teardown.
            if (null != m_nrUploadingSemaphore)
            {
                m_nrUploadingSemaphore.Release();
            }
        }

        /// <summary>
        /// Check if the given IFirmwareImageUploader can start or had to wait
        /// </summary>
        /// <param name="uploader">Uploader whose request to check</param>
        /// <returns>true if it can start, false if it has to wait</returns>
        internal bool CanStart(IFirmwareImageUploader uploader)
        {
            bool ret;
            bool locked = false;
            try
            {
                Monitor.Enter(m_activeUploadsLocker, ref locked);
                ret = true;
                // At most one upload per host at a time, whatever its component type.
                if (m_activeHosts.Contains(uploader.HostOrIpAddress))
                {
                    ret = false;
                }
                if (m_activeComponentTypes.ContainsKey((OmneoComponent)(ushort)uploader.ComponentType) &&
                    m_activeComponentTypes[(OmneoComponent)(ushort)uploader.ComponentType] >= m_maximumConcurrentUploads[(OmneoComponent)(ushort)uploader.ComponentType])
                {
                    ret = false;
                }
                if (ret)
                {
                    // Checking and reserving happen under one lock so two uploaders cannot both
                    // pass for the same host or type.
                    m_activeHosts.Add(uploader.HostOrIpAddress);
                    if (m_activeComponentTypes.ContainsKey((OmneoComponent)(ushort)uploader.ComponentType))
                    {
                        m_activeComponentTypes[(OmneoComponent)(ushort)uploader.ComponentType] = m_activeComponentTypes[(OmneoComponent)(ushort)uploader.ComponentType] + 1;
                    }
                    else
                    {
                        m_activeComponentTypes.Add((OmneoComponent)(ushort)uploader.ComponentType, 1);
                    }
                }
            }
            finally
            {
                if (locked)
                {
                    Monitor.Exit(m_activeUploadsLocker);
                }
            }

            return ret;
        }
        #region private methods
        /// <summary>
        /// Load all valid firmware update plugins with a fitting component type from the given directory.
        /// </summary>
        /// <param name="pluginDirectories">List of plugin directories.</param>
        private void LoadPlugins(ICollection<string> pluginDirectories)
        {
            // Both maps are rebuilt together so every registered type has a concurrency limit that
            // CanStart can look up.
            m_uploaders.Clear();
            m_maximumConcurrentUploads.Clear();
            foreach (string directory in pluginDirectories)
            {
                try
                {
                    foreach (string dll in Directory.GetFiles(directory, "*.dll"))
                    {
                        try
                        {
                            // LoadFile loads each plugin file from its own path by full name; the
                            // directory is not used for probing.
                            Assembly assembly = Assembly.LoadFile(new FileInfo(dll).FullName);
                            foreach (Type type in assembly.GetTypes())
                            {
                                // The interface is matched by name only, so any type with an
                                // interface called IFirmwareImageUploader is tried.
                                Type interfaceType = type.GetInterface(typeof(IFirmwareImageUploader).Name);
                                if (null != interfaceType)
                                {
                                    try
                                    {
                                        // A temporary instance is made only to read ComponentType
                                        // and MaximumConcurrentUploads, then disposed.
                                        IFirmwareImageUploader uploader = Activator.CreateInstance(type) as IFirmwareImageUploader;
                                        if (null == uploader)
                                        {
                                            OcfHostInterface.LogWarning("Class {0} does not implement the expected uploader interface", new object[] { type.Name });
                                            continue;
                                        }
                                        // The first plugin found for a component type wins; later
                                        // ones are logged and ignored, so directory and file order
                                        // decide.
                                        if (!m_uploaders.ContainsKey((OmneoComponent)(ushort)uploader.ComponentType))
                                        {
                                            m_uploaders.Add((OmneoComponent)(ushort)uploader.ComponentType, type);
                                            m_maximumConcurrentUploads.Add((OmneoComponent)(ushort)uploader.ComponentType, (uint)uploader.MaximumConcurrentUploads);
                                            OcfHostInterface.LogInfo("Found uploader for type {0} in '{1}'", new object[] { (OmneoComponent)(ushort)uploader.ComponentType, dll });
                                        }
                                        else
                                        {
                                            OcfHostInterface.LogWarning("Uploader for type {0} already registered; registered class: {1}; assembly: '{2}'",
                                                new object[] { (OmneoComponent)(ushort)uploader.ComponentType, m_uploaders[(OmneoComponent)(ushort)uploader.ComponentType].Name, m_uploaders[(OmneoComponent)(ushort)uploader.ComponentType].Assembly.CodeBase });
                                        }
                                        ((IDisposable)uploader).Dispose();
                                    }
                                    catch (MissingMethodException missingMethodException)
                                    {
                                        OcfHostInterface.LogError("Class {0} cannot be instantiated. {1}", new object[] { type.Name, missingMethodException.Message });
                                    }
                                }
                            }
                        }
                        catch (BadImageFormatException)
                        {
                            OcfHostInterface.LogWarning("Ignored {0}. This is not a .NET assembly.", new object[] { dll });
                        }
                        catch (ReflectionTypeLoadException)
                        {
                            OcfHostInterface.LogWarning("Cannot load types from {0}", new object[] { dll });
                        }
                        catch (NotSupportedException)
                        {
                            OcfHostInterface.LogWarning("Failed to load {0}", new object[] { dll });
                        }
                        catch (TypeLoadException)
                        {
                            OcfHostInterface.LogWarning("Cannot load types from {0}", new object[] { dll });
                        }
                        catch (FileNotFoundException)
                        {
                            OcfHostInterface.LogWarning("Failed to load {0}", new object[] { dll });
                        }
                    }
                }
                catch (DirectoryNotFoundException)
                {
                    OcfHostInterface.LogError("Directory '{0}' not found", new object[] { directory });
                }
                catch (ArgumentException)
                {
                    OcfHostInterface.LogError("Directory '{0}' illegal", new object[] { directory });
                }
            }
        }

        /// <summary>
        /// Run started uploaders if any.
        /// </summary>
        private void RunUploads()
        {
            while (m_runUploadThread)
            {
                // A slot is taken before dequeuing, so at most maxConcurrent batches run at once;
                // NotifyUploaderDone gives the slot back.
                m_nrUploadingSemaphore.WaitOne();

                Uploader uploader = null;
                try
                {
                    BlockingQueue<Uploader> uploadQueue = m_uploadQueue;
                    if (null != uploadQueue)
                    {
                        uploader = uploadQueue.Dequeue();
                    }
                }
                catch (InvalidOperationException)
                {
                    // A closed queue throws here; the loop then ends because the run flag was
                    // cleared before the close.
                    uploader = null;
                }

                if (null != uploader)
                {
                    // This list is changed under m_activeUploadsLocker, as NotifyUploaderDone
                    // and Teardown also take the lock to use it.
                    lock (m_activeUploadsLocker)
                    {
                        m_activeUploads.Add(uploader);
                    }
                    uploader.Start();
                }
            }
        }

        /// <summary>
        /// Run the dispose thread and dispose any uploader object
        /// </summary>
        private void RunDispose()
        {
            while (m_runDisposeThread)
            {
                Uploader uploader = null;
                try
                {
                    uploader = m_disposeQueue.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    uploader = null;
                }

                if (null != uploader)
                {
                    uploader.Dispose();
                }
            }
        }

        /// <summary>
        /// Send asynchronous notifications to subscribers.
        /// </summary>
        private void RunNotification()
        {
            while (m_runNotificationThread)
            {
                BaseUploadEventArgs args = null;
                try
                {
                    args = m_notificationQueue.Dequeue();
                }
                catch (InvalidOperationException)
                {
                    args = null;
                }

                try
                {
                    if (null != args)
                    {
                        GUIUploadEventArgs guiUploadEventArgs = args as GUIUploadEventArgs;
                        GUIProgressEventArgs guiProgressEventArgs = args as GUIProgressEventArgs;

                        if (null != guiUploadEventArgs)
                        {
                            // Listeners are invoked on this thread, in the order the events were
                            // queued, so a slow handler holds back all later events.
                            UploadStatus?.Invoke(this, guiUploadEventArgs);
                        }
                        else if (null != guiProgressEventArgs)
                        {
                            UploadProgress?.Invoke(this, guiProgressEventArgs);
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Unknown event type ({0}) received for notification", new object[] { args.GetType().Name });
                        }
                    }
                }
                catch (InvalidOperationException ie)
                {
                    OcfHostInterface.LogWarning("Error in dispatching GUI events {0} {1} {2}", new object[] { ie.Message, ie.Source, ie.StackTrace });
                }
            }
        }
        #endregion private methods
    }
} // namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
