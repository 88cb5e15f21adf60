using Ixdalin.Omneo.DataTypes;
using System;
using System.Collections.ObjectModel;
using Oca.Occ.DataTypes.Framework;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload Controller interface
    /// </summary>
    public interface IFirmwareUploadController
    {
        /// <summary>
        /// The event raised to notify the GUI of the status of an upload.
        /// </summary>
        event EventHandler<GUIUploadEventArgs> UploadStatus;

        /// <summary>
        /// The event raised to notify the GUI of the progress of an upload.
        /// </summary>
        event EventHandler<GUIProgressEventArgs> UploadProgress;

        /// <summary>
        /// Get the supported OMNEO components/components that this controller supports.
        /// </summary>
        ReadOnlyCollection<OmneoComponent> SupportedComponents { get; }

        /// <summary>
        /// Get/Set the maximum concurrent uploads allowed
        /// </summary>
        int MaxConcurrentUploads { get; set; }

        /// <summary>
        /// schedule the upload
        /// </summary>
        /// <param name="images">The images to upload</param>
        /// <param name="uploadOrder">the order the images are set to be uploaded</param>
        /// <param name="currentVersion">
        ///     key = OCA component id to upload
        ///     value = the component version.
        /// </param>
        bool ScheduleUpload(bool secure, Collection<FirmwareImageData> images, ReadOnlyCollection<OmneoComponent> uploadOrder,
            ReadOnlyDictionary<UInt32, ReadOnlyCollection<OcaVersion>> currentVersion);

        /// <summary>
        /// Set the firmware upload manager to this controller
        /// </summary>
        void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager);
    }
}
