namespace Ixdalin.Omneo.FirmwareUploadTool.UI
{
    using System;

    using Ixdalin.Omneo.FirmwareUploadTool.Upload;

    using LogMessageEventArgs = Oca.HostInterface.Interfaces.LogMessageEventArgs;

    /// <summary>
    /// Teardown: the counterpart of Initialize.
    /// </summary>
    public partial class Mainwindow
    {
        /// <summary>
        /// Undoes Initialize: stops the refresh timer and the event thread, detaches every handler that
        /// Initialize attached, tears the upload manager down and removes all tabs and devices, so Initialize
        /// can run again. Does nothing when not initialized.
        /// </summary>
        /// <param name="closeLogFile">True to close the manager's log file.</param>
        /// <param name="disposeController">True to dispose of the manager's upload controller.</param>
        private void Teardown(bool closeLogFile, bool disposeController)
        {
            if (!this.m_bInitialized)
            {
                return;
            }

            this.m_refreshTimer.Stop();
            this.m_refreshTimer.Dispose();
            this.m_refreshTimer = null;

            this.m_tcDevices.SelectedIndexChanged -= new EventHandler(this.OnTabpageSelectedIndexChanged);
            this.SizeChanged -= new EventHandler(this.OnWindowSizeLocationChanged);
            this.LocationChanged -= new EventHandler(this.OnWindowSizeLocationChanged);

            this.m_firmwareUploadManager.LogicalDeviceDiscovered -= new EventHandler<LogicalDeviceDiscoveryEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.FailsafeDeviceDiscovered -= new EventHandler<DiscoveredDeviceEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.ComponentUploadProgress -= new EventHandler<GUIComponentProgressEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.ComponentUploadStatus -= new EventHandler<GUIComponentStatusEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.LogicalDeviceUploadProgress -= new EventHandler<GUILogicalDeviceProgressEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.LogicalDeviceUploadStatus -= new EventHandler<GUILogicalDeviceStatusEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.LogicalDeviceConnectionStatus -= new EventHandler<GUILogicalDeviceConnectionStatusEventArgs>(this.OnEventReceived);
            this.m_firmwareUploadManager.UploadInProgress -= new EventHandler<BooleanEventArgs>(this.OnUploadInProgress);
            this.m_firmwareUploadManager.LogMessage -= new EventHandler<LogMessageEventArgs>(this.OnLogMessage);
            this.m_firmwareUploadManager.Teardown(closeLogFile, disposeController);

            // Closing the queue ends the event thread: its blocking Dequeue throws InvalidOperationException.
            this.m_eventQueue.Close();

            this.CloseUploadControls();
            this.ResetMenustrip();

            this.m_bInitialized = false;
        }
    }
}
