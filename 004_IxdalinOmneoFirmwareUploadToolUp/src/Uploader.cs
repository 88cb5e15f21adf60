/*
 * Runs firmware uploads one at a time on a background thread. It takes every unordered uploader
 * first, then the ordered uploaders component by component, in the sequence given by the upload
 * order list. Each taken uploader waits for the controller's permission and is then stepped until
 * it reports no more work, while its status and progress events are forwarded to the controller
 * with the physical device id looked up for it. Start launches the worker; Stop, Abort and Dispose
 * clear the run flag that the worker's loops check. When the worker's loop ends, it tells the
 * controller through NotifyUploaderDone.
 */
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;
using System;
using System.Collections.Generic;
using System.Threading;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    internal sealed class Uploader : BaseClass
    {
        private const string OBJECT_NAME = "Uploader";
        /// <summary>
        /// Milliseconds between polls of the controller while an uploader waits for permission to
        /// start.
        /// </summary>
        private const int START_CHECK_INTERVAL = 1000;

        private FirmwareUploadController m_controller;

        /// <summary>
        /// Components in the order their ordered uploaders are processed; a component with no entry
        /// in the dictionary yields nothing and is skipped.
        /// </summary>
        private List<OmneoComponent> m_uploadOrder;

        /// <summary>
        /// Uploaders are moved here when taken for processing so that Dispose still reaches them after they
        /// leave the pending lists.
        /// </summary>
        private List<IFirmwareImageUploader> m_finishedUploaders = new List<IFirmwareImageUploader>();
        /// <summary>
        /// Consumed from the front, so processing follows list order; all of these are handed out
        /// before any ordered uploader.
        /// </summary>
        private List<IFirmwareImageUploader> m_unorderedUploaders;
        /// <summary>
        /// Each list is emptied from the front, and a component's key is removed once its list is
        /// empty.
        /// </summary>
        private Dictionary<OmneoComponent,List<IFirmwareImageUploader> > m_orderedUploaders;
        
        /// <summary>
        /// Cleared by Stop, Abort and Dispose, and by the worker itself when nothing is left; it is
        /// checked between upload steps, so a running upload stops after its current step returns.
        /// </summary>
        private bool m_runWorkerThread;
        private Thread m_workerThread;
        private Dictionary<IFirmwareImageUploader, UInt64> m_physicalDeviceIds;
        /// <summary>
        /// Shared by all uploaders: once any one reports UploadCanceled, each later uploader taken
        /// by this worker is reported canceled instead of being run.
        /// </summary>
        private FirmwareUploadStatus m_latestUploaderStatus;

        public Uploader(FirmwareUploadController controller, Dictionary<IFirmwareImageUploader, UInt64> physicalDeviceIds,
            List<OmneoComponent> uploadOrder, List<IFirmwareImageUploader> unorderedUploaders, Dictionary<OmneoComponent, List<IFirmwareImageUploader>> orderedUploaders)
        {
            m_controller = controller;
            m_uploadOrder = uploadOrder;
            m_physicalDeviceIds = physicalDeviceIds;
            m_unorderedUploaders = unorderedUploaders;
            m_orderedUploaders = orderedUploaders;
        }

        public void Start()
        {
            if (false == this.Disposed)
            {
                m_workerThread = new Thread(RunUpload);
                m_workerThread.Name = "UploaderRunUpload";
                m_workerThread.IsBackground = true;
                m_runWorkerThread = true;
                m_workerThread.Start();
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        public bool Stop(int timeout)
        {
            if (false == this.Disposed)
            {
                bool success = true;
                m_runWorkerThread = false;
                if (null != m_workerThread)
                {
                    // Join returns false when the worker has not ended within timeout
                    // milliseconds; the thread reference is then kept so a later Stop, Abort or
                    // Dispose can still reach it.
                    success = m_workerThread.Join(timeout);
                    if (success)
                    {
                        m_workerThread = null;
                    }
                }
                return success;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        public void Abort()
        {
            if (false == this.Disposed)
            {
                m_runWorkerThread = false;
                if (null != m_workerThread)
                {
                    // Thread.Abort raises ThreadAbortException in the worker, and RunUpload
                    // catches nothing, so NotifyUploaderDone at its end is not reached if the
                    // worker is still running.
                    m_workerThread.Abort();
                }
                m_workerThread = null;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (false == this.Disposed)
                {
                    m_runWorkerThread = false;
                    if (null != m_workerThread)
                    {
                        m_workerThread.Abort();
                        m_workerThread = null;
                    }

                    if (disposing)
                    {
                        // Uploaders still pending are disposed from the two source collections,
                        // and those already taken by the worker from m_finishedUploaders.
                        foreach (IFirmwareImageUploader uploader in m_unorderedUploaders)
                        {
                            uploader.Dispose();
                        }

                        foreach(var pair in m_orderedUploaders)
                        {
                            foreach(var uploader in pair.Value)
                            {
                                uploader.Dispose();
                            }
                        }

                        foreach(var uploader in m_finishedUploaders)
                        {
                            uploader.Dispose();
                        }
                    }
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private void OnUploadStatus(object sender, UploadEventArgs e)
        {
            if (false == this.Disposed)
            {
                m_latestUploaderStatus = e.Status;
                IFirmwareImageUploader uploader = sender as IFirmwareImageUploader;
                UInt64 physicalId = 0;
                // An uploader without a mapped physical id is reported to the controller with id
                // 0.
                if (m_physicalDeviceIds.ContainsKey(uploader))
                {
                    physicalId = m_physicalDeviceIds[uploader];
                }
                m_controller.UpdateUploadStatus(uploader, physicalId, e.Status);
            }
        }

        private void OnUploadProgress(object sender, ProgressEventArgs e)
        {
            if (false == this.Disposed)
            {
                IFirmwareImageUploader uploader = sender as IFirmwareImageUploader;
                UInt64 physicalId = 0;
                if (m_physicalDeviceIds.ContainsKey(uploader))
                {
                    physicalId = m_physicalDeviceIds[uploader];
                }
                m_controller.UpdateUploadProgress(uploader, physicalId, e.Progress);
            }
        }

        private void RunUpload()
        {
            int numOrderedUploaders = 0;

            // One pass per uploader: the unordered list is checked first on every pass, then the
            // ordered components from where the previous pass left off.
            while (m_runWorkerThread)
            {
                IFirmwareImageUploader uploader = GetNextUnorderedUploader();

                // numOrderedUploaders only grows, so a component is not revisited once it yields
                // null. Example with order [A, B] where A has nothing left: A yields null, the
                // index moves to 1, and B's first uploader is taken.
                while ((null == uploader) && (numOrderedUploaders < m_uploadOrder.Count))
                {
                    uploader = GetNextOrderedUploader(m_uploadOrder[numOrderedUploaders]);
                    if (null == uploader)
                    {
                        // Move to the next type
                        numOrderedUploaders++;
                    }
                }

                if (null != uploader)
                {
                    // Recorded before the wait so that Dispose still reaches the uploader while it
                    // waits or runs.
                    m_finishedUploaders.Add(uploader);
                    // wait until we get the go from the controller
                    while(m_runWorkerThread && false == m_controller.CanStart(uploader))
                    {
                        // Polls once per second; if the worker is stopped while waiting, the code
                        // below still runs, but the step loop exits without taking a step.
                        Thread.Sleep(START_CHECK_INTERVAL);
                    }
                    
                    if(FirmwareUploadStatus.UploadCanceled != m_latestUploaderStatus)
                    {
                        uploader.UploadStatus += OnUploadStatus;
                        uploader.UploadProgress += OnUploadProgress;
                        // The loop ends when ExecuteUploadStep returns false or the worker is
                        // stopped, with a 10 ms pause between steps.
                        while(m_runWorkerThread && uploader.ExecuteUploadStep())
                        {
                            Thread.Sleep(10);
                        }
                        // Handlers are detached so that a finished uploader no longer reports to
                        // the controller through this instance.
                        uploader.UploadStatus -= OnUploadStatus;
                        uploader.UploadProgress -= OnUploadProgress;
                    }
                    else
                    {
                        // Reports the cancel for the skipped uploader through the same path as a
                        // real status event, so the controller receives it with that uploader's
                        // physical id.
                        OnUploadStatus(uploader, new UploadEventArgs(uploader.ComponentType, uploader.HostOrIpAddress, uploader.Port, FirmwareUploadStatus.UploadCanceled));
                    }
                }
                else
                {
                    // Neither source has an uploader left, so the outer loop ends.
                    m_runWorkerThread = false;
                }
            }
            // Reached when every uploader has been handed out and also after Stop clears the run
            // flag.
            m_controller.NotifyUploaderDone(this);
        }       

        /// <summary>
        /// This method returns the uploader for the next device upload item to process.
        /// </summary>
        /// <returns>If there is another uploader to process, this method returns it. Otherwise it 
        /// returns null.</returns>
        private IFirmwareImageUploader GetNextUnorderedUploader()
        {
            IFirmwareImageUploader uploader = null;
            // the next uploader is always the first uploader
            if (m_unorderedUploaders.Count > 0)
            {
                uploader = m_unorderedUploaders[0];
                // Removal from the pending list means each uploader is handed out only once.
                m_unorderedUploaders.RemoveAt(0);
            }
            return uploader;
        }

        /// <summary>
        /// This method returns the uploader for the next device upload item of the given component to process.
        /// </summary>
        /// <returns>If there is another uploader to process, this method returns it. Otherwise it 
        /// returns null.</returns>
        private IFirmwareImageUploader GetNextOrderedUploader(OmneoComponent component)
        {
            IFirmwareImageUploader uploader = null;
            // the next uploader is always the first uploader
            if (m_orderedUploaders.ContainsKey(component) && m_orderedUploaders[component].Count > 0)
            {
                uploader = m_orderedUploaders[component][0];
                m_orderedUploaders[component].RemoveAt(0);
                
                // if no more uploaders of this type are around, remove it from the dictionary
                if (m_orderedUploaders[component].Count == 0)
                {
                    // After removal, ContainsKey is false for this component, and Dispose no
                    // longer visits an empty list for it.
                    m_orderedUploaders.Remove(component);
                }
            }
            return uploader;
        }
    }
}
