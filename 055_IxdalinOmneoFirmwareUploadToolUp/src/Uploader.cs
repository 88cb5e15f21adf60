/*
 * Runs firmware image uploaders one at a time on a background thread: every unordered uploader is
 * taken first, then the ordered uploaders component by component, following m_uploadOrder. For
 * each uploader the worker polls the controller's CanStart, then subscribes to its status and
 * progress events and repeats ExecuteUploadStep until it returns false or a stop is requested. The
 * handlers forward each event to the controller together with the uploader's physical device id.
 * Start creates the worker; Stop, Abort and Dispose clear the shared run flag. When the loop ends
 * normally or by Stop, NotifyUploaderDone tells the controller.
 */
#region Usings

using System;
using System.Collections.Generic;
using System.Threading;

using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;

#endregion
namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Handle the Upload (Loads all firmware images in a thread)
    /// </summary>
    internal sealed class Uploader : BaseClass
    {
        #region Constants

        /// <summary>
        /// The "Uploader" constant.
        /// </summary>
        private const string OBJECT_NAME = "Uploader";

        /// <summary>
        /// Milliseconds slept between CanStart polls in RunUpload.
        /// </summary>
        private const int START_CHECK_INTERVAL = 1000;

        #endregion

        #region Private Variables

        private FirmwareUploadController m_controller;

        /// <summary>
        /// Order in which the component queues of m_orderedUploaders are drained; a component with
        /// no entry there is skipped.
        /// </summary>
        private List<OmneoComponent> m_uploadOrder;

        /// <summary>
        /// These lists are held by reference and consumed by the worker thread, which removes each
        /// uploader from the front as it is taken.
        /// </summary>
        private List<IFirmwareImageUploader> m_unorderedUploaders;
        /// <summary>
        /// Per-component queues; a component's entry is removed once its list is empty.
        /// </summary>
        private Dictionary<OmneoComponent, List<IFirmwareImageUploader>> m_orderedUploaders;

        /// <summary>
        /// The "_runWorkerThread" variable.
        /// </summary>
        private bool m_runWorkerThread;

        /// <summary>
        /// The "_workerThread" variable.
        /// </summary>
        private Thread m_workerThread;

        /// <summary>
        /// Uploaders with no entry here are reported to the controller with device id 0.
        /// </summary>
        private Dictionary<IFirmwareImageUploader, ulong> m_physicalDeviceIds;

        /// <summary>
        /// Only the status handler sets this, so once any event reports Aborted, each uploader
        /// taken afterwards is skipped and only reported as Aborted.
        /// </summary>
        private FirmwareUploadStatus m_latestUploaderStatus;

        /// <summary>
        /// Every uploader is added here as soon as it is taken from a queue, so Dispose still
        /// reaches it after it has left the queues.
        /// </summary>
        private List<IFirmwareImageUploader> m_finishedUploaders = new List<IFirmwareImageUploader>();
        #endregion

        #region Constructors

        /// <summary>
        /// The constructor for the "Uploader" class.
        /// </summary>
        public Uploader(FirmwareUploadController controller, 
            Dictionary<IFirmwareImageUploader, ulong> physicalDeviceIds,
            List<OmneoComponent> uploadOrder, List<IFirmwareImageUploader> unorderedUploaders,
            Dictionary<OmneoComponent, List<IFirmwareImageUploader>> orderedUploaders)
            : base()
        {
            this.m_controller = controller;
            this.m_uploadOrder = uploadOrder;
            this.m_physicalDeviceIds = physicalDeviceIds;

            this.m_unorderedUploaders = unorderedUploaders;
            this.m_orderedUploaders = orderedUploaders;
        }

        #endregion

        #region Method Definitions

        /// <summary>
        /// Starts the upload thread
        /// </summary>
        public void Start()
        {
            if (!Disposed)
            {
                m_workerThread = new Thread(RunUpload);
                m_workerThread.Name = "UploaderRunUpload";
                m_workerThread.IsBackground = true;
                // The flag must be true before the thread starts, or RunUpload's loop would exit
                // at once; a background thread does not keep the process alive.
                m_runWorkerThread = true;
                m_workerThread.Start();

            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }

        }

        /// <summary>
        /// Stops the upload
        /// </summary>
        /// <param name="timeout">Timeout in milliseconds</param>
        /// <returns>True if the upload thread ended within the timeout</returns>
        public bool Stop(int timeout)
        {
            if (!Disposed)
            {
                bool result = true;

                // Clearing the flag lets RunUpload leave its wait and step loops at the next
                // check; Join then waits up to the timeout.
                m_runWorkerThread = false;

                if (m_workerThread != null)
                {
                    result = m_workerThread.Join(timeout);
                    if (result)
                    {
                        // The reference is kept when Join times out, so a later Stop can wait on
                        // the same thread again.
                        m_workerThread = null;
                    }
                }

                return result;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        public void Abort()
        {
            if (!Disposed)
            {
                m_runWorkerThread = false;

                if (m_workerThread != null)
                {
                    // Thread.Abort raises ThreadAbortException in the worker, so RunUpload can end
                    // without reaching NotifyUploaderDone.
                    m_workerThread.Abort();
                }
                m_workerThread = null;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Method which performs the Dispose functionality.
        /// </summary>
        /// <param name="disposing">
        /// Boolean value indicating whether an explicit call to Dispose was made.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    m_runWorkerThread = false;

                    if (m_workerThread != null)
                    {
                        m_workerThread.Abort();
                        m_workerThread = null;
                    }


                    // Uploaders are disposed only on an explicit Dispose; the queues hold those
                    // never taken and m_finishedUploaders holds those already taken.
                    if (disposing)
                    {
                        foreach (IFirmwareImageUploader uploader in m_unorderedUploaders)
                        {
                            uploader.Dispose();
                        }

                        foreach (KeyValuePair<OmneoComponent, List<IFirmwareImageUploader>> entry in m_orderedUploaders)
                        {
                            foreach (IFirmwareImageUploader uploader in entry.Value)
                            {
                                uploader.Dispose();
                            }
                        }

                        foreach (IFirmwareImageUploader uploader in m_finishedUploaders)
                        {
                            uploader.Dispose();
                        }
                    }
                }
            }
            finally
            {
                // The base class is disposed even if disposing an uploader throws.
                base.Dispose(disposing);
            }
        }

        private void OnUploadStatus(object sender, UploadEventArgs e)
        {
            if (!Disposed)
            {
                // Runs for events raised during ExecuteUploadStep and also for the direct Aborted
                // report in RunUpload.
                m_latestUploaderStatus = e.Status;

                IFirmwareImageUploader uploader = sender as IFirmwareImageUploader;
                ulong physicalDeviceId = 0;

                if (m_physicalDeviceIds.ContainsKey(uploader))
                {
                    physicalDeviceId = m_physicalDeviceIds[uploader];
                }

                m_controller.UpdateUploadStatus(uploader, physicalDeviceId, e.Status);
            }
        }

        private void OnUploadProgress(object sender, ProgressEventArgs e)
        {
            if (!Disposed)
            {
                IFirmwareImageUploader uploader = sender as IFirmwareImageUploader;
                ulong physicalDeviceId = 0;

                if (m_physicalDeviceIds.ContainsKey(uploader))
                {
                    physicalDeviceId = m_physicalDeviceIds[uploader];
                }

                m_controller.UpdateUploadProgress(uploader, physicalDeviceId, e.Progress);
            }
        }

        private void RunUpload()
        {
            // Kept across outer iterations so exhausted components are not visited again;
            // unordered uploaders are still checked first on each pass.
            int orderIndex = 0;

            while (m_runWorkerThread)
            {
                IFirmwareImageUploader nextUploader = GetNextUnorderedUploader();

                // For example, with order [A, B] and one uploader for A: the first pass takes it
                // and leaves orderIndex at 0; the next pass finds A's entry removed, advances to 1
                // and takes from B.
                while ((nextUploader == null) && (orderIndex < m_uploadOrder.Count))
                {
                    nextUploader = GetNextOrderedUploader(m_uploadOrder[orderIndex]);
                    if (nextUploader == null)
                    {
                        orderIndex++;
                    }
                }

                if (nextUploader != null)
                {
                    // Added before the wait so Dispose covers it even if the run is stopped before
                    // it starts.
                    m_finishedUploaders.Add(nextUploader);
                    // It keeps polling until the controller allows the start, or until Stop or
                    // Abort is called.
                    while (m_runWorkerThread && !m_controller.CanStart(nextUploader))
                    {
                        Thread.Sleep(START_CHECK_INTERVAL);
                    }

                    // An Aborted status seen earlier stops this uploader from running; it is
                    // reported as Aborted to the controller instead.
                    if (m_latestUploaderStatus != FirmwareUploadStatus.Aborted)
                    {
                        nextUploader.UploadStatus += OnUploadStatus;
                        nextUploader.UploadProgress += OnUploadProgress;

                        // ExecuteUploadStep returns true while work remains; the run flag is
                        // checked before each step, so Stop takes effect between steps.
                        while (m_runWorkerThread && nextUploader.ExecuteUploadStep())
                        {
                            Thread.Sleep(10);
                        }

                        // Unsubscribed after the loop so a finished or stopped uploader no longer
                        // reaches the controller.
                        nextUploader.UploadStatus -= OnUploadStatus;
                        nextUploader.UploadProgress -= OnUploadProgress;
                    }
                    else
                    {
                        OnUploadStatus(nextUploader, new UploadEventArgs(nextUploader.ComponentType, nextUploader.HostOrIpAddress, nextUploader.Port, FirmwareUploadStatus.Aborted));
                    }
                }
                else
                {
                    // No uploader is left in any queue, so the loop ends.
                    m_runWorkerThread = false;
                }
            }

            // Reached after the queues run empty or after Stop or Dispose clears the flag.
            m_controller.NotifyUploaderDone(this);
        }

        private IFirmwareImageUploader GetNextUnorderedUploader()
        {
            IFirmwareImageUploader result = null;

            if (m_unorderedUploaders.Count > 0)
            {
                result = m_unorderedUploaders[0];
                // Taking from the front runs unordered uploaders in list order.
                m_unorderedUploaders.RemoveAt(0);
            }

            return result;
        }

        private IFirmwareImageUploader GetNextOrderedUploader(OmneoComponent component)
        {
            IFirmwareImageUploader result = null;

            if (m_orderedUploaders.ContainsKey(component) && (m_orderedUploaders[component].Count > 0))
            {
                result = m_orderedUploaders[component][0];
                m_orderedUploaders[component].RemoveAt(0);
                if (m_orderedUploaders[component].Count == 0)
                {
                    // Dropping the empty entry makes the next lookup for this component return
                    // null, which moves RunUpload on to the next component.
                    m_orderedUploaders.Remove( component );
                }
            }

            return result;
        }

        #endregion
    }
}
