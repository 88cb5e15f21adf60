using System;
using System.Collections.ObjectModel;
using Ixdalin.Omneo.DataTypes;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Contract for turning selected images into scheduled uploads and relaying their progress and
    /// status to the GUI.
    /// </summary>
    public interface IFirmwareUploadController
    {
        ReadOnlyCollection<OmneoComponent> SupportedComponents { get; }

        event EventHandler<GUIProgressEventArgs> UploadProgress;

        event EventHandler<GUIUploadEventArgs> UploadStatus;

        /// <summary>
        /// Write-only; the limit cannot be read back through this interface.
        /// </summary>
        int MaxConcurrentUploads { set; }

        /// <summary>
        /// Schedule an upload for a list of images to be apply to a list of devices
        /// </summary>
        /// <param name="secure">Boolean to indicate if we are to use a secure connection or not</param>
        /// <param name="images">A collection of images to be uploaded</param>
        /// <param name="uploadOrder">The component order sequence for upload</param>
        /// <returns>True if able to schedule the upload or false</returns>
        bool ScheduleUpload(bool secure, Collection<FirmwareImageData> images, ReadOnlyCollection<OmneoComponent> uploadOrder);

        /// <summary>
        /// The manager is supplied after construction, so it must be set before scheduling uploads
        /// that depend on it.
        /// </summary>
        void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager);
    }
}
