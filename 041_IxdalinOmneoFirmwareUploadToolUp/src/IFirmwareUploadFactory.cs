using System;
using System.Net;
using System.Net.NetworkInformation;
using Ixdalin.Omneo.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Creates and destroys the objects the upload tool needs, and tells the user when no usable
    /// network interface exists.
    /// </summary>
    public interface IFirmwareUploadFactory
    {
        /// <summary>
        /// Picks the network interface from the settings and returns its name, DNS suffix and
        /// unicast addresses through the out parameters, along with the chosen index.
        /// </summary>
        int GetNetworkInterfaceIndex(IFirmwareUploadToolSettings userSettings, out string selectedIndexName, out string dnsSuffix, out UnicastIPAddressInformationCollection unicastAddresses);

        /// <summary>
        /// Method which creates a failsafe updater.
        /// </summary>
        /// <param name="localAddress">The local address to use</param>
        /// <param name="interfaceName">The name of the interface</param>
        /// <param name="updater">The failsafe updater object</param>
        /// <returns>Boolean true when it was created, false otherwise</returns>
        bool CreateFailsafeUpdater(IPAddress localAddress, string interfaceName, out IFailsafeUpdater updater);

        /// <summary>
        /// Method used to create the firmware upload manager object
        /// which will be used by the upload tool to control the uploading of
        /// firmware to the discovered devices.
        /// </summary>
        /// <param name="userSettings">The user settings object</param>
        /// <param name="localAddress">The local address for this application instance</param>
        /// <param name="failsafeUpdater">The failsafe updater object, if one exists</param>
        /// <param name="dnsSuffix">The DNS suffix if one if available</param>
        /// <returns>Returns a firmware upload manager object</returns>
        IFirmwareUploadManager CreateFirmwareUploadManager(IFirmwareUploadToolSettings userSettings, IPAddress localAddress, IFailsafeUpdater failsafeUpdater, string dnsSuffix);

        /// <summary>
        /// Method used to destroy the firmware upload manager object
        /// </summary>
        /// <param name="manager">The manager object</param>
        void DestroyFirmwareUploadManager(IFirmwareUploadManager manager);

        /// <summary>
        /// User notification method.  Called by the appliction to notify the user
        /// that OMNEO could not start because of an IP address problem.  The service
        /// could not start because an interface was not operational.
        /// </summary>
        /// <param name="interfaceName">The selected interface name</param>
        void UserNotifyNetworkInterfaceNotOperational(string interfaceName);

        /// <summary>
        /// User notification method.  Called by the applicaiton to notify the user
        /// that OMNEO could not start because of an IP address problem.  No
        /// suitable interface was found.
        /// </summary>
        /// <param name="interfaceName">The selected interface name</param>
        void UserNotifyNoNetworkInterfaceOperational(string interfaceName);
    }
}
