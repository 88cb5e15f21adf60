using System;
using System.Net;
using Ixdalin.CAP.OCP.Data;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Class used for uploading firmware.  It allows the application to determin how many
    /// devices the firmware can be sent to at one time, connect, send the firmware, start
    /// the firmware and report its status.
    /// </summary>
    public interface IFirmwareImageUploader: IDisposable
    {
        /// <summary>
        /// Raised to report the result of each upload stage driven by ExecuteUploadStep.
        /// </summary>
        event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// Raised while firmware data is sent, so callers can show transfer progress.
        /// </summary>
        event EventHandler<ProgressEventArgs> UploadProgress;

        /// <summary>
        /// The component type for this uploader
        /// </summary>
        OcpComponent ComponentType { get; }

        /// <summary>
        /// The maximum number of concurrent uploads
        /// </summary>
        int MaximumConcurrentUploads { get; }

        /// <summary>
        /// Set or Get whether to use IPV6
        /// </summary>
        bool UseIpV6 { get; set; }

        /// <summary>
        /// Set or Get the Host or IP Address of the device to be uploaded
        /// </summary>
        string HostOrIpAddress { get; set; }

        /// <summary>
        /// Set or Get the port number to use for uploading
        /// </summary>
        int Port { get; set; }

        /// <summary>
        /// Set or Get whether to use secure connection for uploading
        /// </summary>
        bool Secure { get; set; }

        /// <summary>
        /// Set or get the local interface ip address to use for uploading
        /// </summary>
        IPAddress LocalIPAddress { get; set; }

        /// <summary>
        /// Supplies the image bytes and their checksum; call it before the upload step that sends
        /// the firmware.
        /// </summary>
        void SetData(byte[] data, int crc);

        /// <summary>
        /// Method for executing one step of the upload process
        /// This method performs the upload one step at a time.  The first
        /// time it is called it initiates the connection to the device.
        /// The next time it is called it uploads the firmware to the connected
        /// device.  The last time it is called it initiates a start command
        /// for the newly uploaded firmware.
        /// </summary>
        /// <returns>True if there is an upload in progress false otherwise</returns>
        bool ExecuteUploadStep();
    }
}
