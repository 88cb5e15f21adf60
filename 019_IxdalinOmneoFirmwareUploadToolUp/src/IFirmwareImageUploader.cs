using Ixdalin.CAP.OCP.Data;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes.Framework;
using System;
using System.Net;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Image Uploader interface used to abstract the details of the firmware upload mechanism (OCP/OCA)
    /// </summary>
    public interface IFirmwareImageUploader : IDisposable
    {
        /// <summary>
        /// The event raised to notify the status of the upload.
        /// </summary>
        event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// The event raised to notify the progress of the upload.
        /// </summary>
        event EventHandler<ProgressEventArgs> UploadProgress;

        /// <summary>
        /// The Ocp component type (CONTROLLER, DSP etc.)
        /// </summary>
        OcpComponent ComponentType { get; }

        /// <summary>
        /// Retrieves the maximum number of concurrent uploads of this type
        /// </summary>
        int MaximumConcurrentUploads { get; }

        /// <summary>
        /// use IPV6 or not
        /// </summary>
        bool UseIpV6 { get; set; }

        /// <summary>
        /// The host name or IP Address
        /// </summary>
        string HostOrIpAddress { get; set; }

        /// <summary>
        /// The port to connect to.
        /// </summary>
        int Port { get; set; }

        /// <summary>
        /// Set secure connection
        /// </summary>
        bool Secure { get; set; }

        /// <summary>
        /// The local IP address to connect from.
        /// </summary>
        IPAddress LocalIPAddress { get; set; }

        /// <summary>
        /// Sets the firmware data to upload, as well as updating the components current version.
        /// </summary>
        /// <param name="data">Component's firmware image data.</param>
        /// <param name="crc">CRC32 calculated over the data.</param>
        void SetData(byte[] data, int crc);

        /// <summary>
        /// Starts the execution of the upload. Returns true if the update has started successfully.
        /// </summary>
        bool ExecuteUploadStep();

    }
}
