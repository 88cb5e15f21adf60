using System;
using System.Collections.Generic;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;

namespace Ixdalin.Omneo.Interfaces
{
    /// <summary>
    /// Serves firmware to devices in failsafe mode (implemented by FailsafeUpdater).
    /// </summary>
    public interface IFailsafeUpdater
    {
        /// <summary>Progress of a transfer to a failsafe device (TftpProgressEventArgs)</summary>
        event EventHandler<EventArgs> SessionProgress;

        bool Initialize(int networkInterfaceIndex, ICollection<string> failsafePaths, bool includeSubDirs);

        void Shutdown();

        void AddFailsafeDevice(string hostName);

        string GetFailsafeDeviceHostName(string host);

        void OnDeviceInformationReceived(object sender, PhysicalDeviceDiscoveryEventArgs e);
    }
}
