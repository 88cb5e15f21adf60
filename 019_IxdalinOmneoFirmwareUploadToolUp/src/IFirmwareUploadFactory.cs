using Ixdalin.Omneo.Interfaces;
using System.Net;
using System.Net.NetworkInformation;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload Factory interface used to create the firmware upload plugin and failsafe updater
    /// </summary>
    public interface IFirmwareUploadFactory
    {
        /// <summary>
        /// Retrieves the index of the network interface from user settings. 
        /// Returns -1 if no network interfaces found.
        /// </summary>
        int GetNetworkInterfaceIndex(IFirmwareUploadToolSettings userSettings, out string selectedIndexName, out string dnsSuffix, out UnicastIPAddressInformationCollection unicastAddresses);

        /// <summary>
        /// creates a failsafe updater
        /// </summary>
        bool CreateFailsafeUpdater(IPAddress localAddress, string interfaceName, out IFailsafeUpdater updater);

        /// <summary>
        /// Creates the firmware upload manager if it has not already been created. 
        /// </summary>
        IFirmwareUploadManager CreateFirmwareUploadManager(IFirmwareUploadToolSettings userSettings, IPAddress localAddress, IFailsafeUpdater failsafeUpdater, string dnsSuffix);

        /// <summary>
        /// Destroy the created firmware upload manager.
        /// </summary>
        void DestroyFirmwareUploadManager(IFirmwareUploadManager manager);

        /// <summary>
        /// Save the operational interface
        /// </summary>
        void UserNotifyNetworkInterfaceNotOperational(string interfaceName);

        /// <summary>
        /// Save no operational interface
        /// </summary>
        void UserNotifyNoNetworkInterfaceOperational(string interfaceName);
    }
}
