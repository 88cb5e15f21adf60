using System;
using System.Collections.ObjectModel;
using Ixdalin.Omneo.Factory;
using Oca.HostInterface.Interfaces;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload Manager Interface.  Contains the interface to the OMNEO functionality
    /// used by the upload tool
    /// </summary>
    public interface IFirmwareUploadManager
    {
        /// <summary>
        /// Container for the OMNEO Supported Components
        /// </summary>
        ReadOnlyCollection<OcpComponent> SupportedComponents { get; }

        /// <summary>
        /// Container for the Omneo Supported Components
        /// </summary>
        ReadOnlyCollection<OmneoComponent> SupportedOmneoComponents { get; }

        /// <summary>
        /// Event handler for communicating the device discovery process to
        /// the upload tool
        /// </summary>
        event EventHandler<DiscoveredDeviceEventArgs> DeviceDiscovered;

        /// <summary>
        /// Event handler for communicating the failsafe device discovery process
        /// to the user interface
        /// </summary>
        event EventHandler<DiscoveredDeviceEventArgs> FailsafeDeviceDiscovered;

        /// <summary>
        /// Event handler for communicating the results of the physical device information retrieval
        /// to the user interface.
        /// </summary>
        event EventHandler<PhysicalDeviceDiscoveryEventArgs> DeviceInformationReceived;

        /// <summary>
        /// Event handler for communicating the results of the logical device discovery
        /// to the user interface.
        /// </summary>
        event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscovered;

        /// <summary>
        /// Event handler for communicating the progress of the firmware upload
        /// to the upload tool
        /// </summary>
        event EventHandler<GUIComponentProgressEventArgs> ComponentUploadProgress;

        /// <summary>
        /// Event handler for communicating the status of the firmware upload
        /// to the upload tool
        /// </summary>
        event EventHandler<GUIComponentStatusEventArgs> ComponentUploadStatus;

        /// <summary>
        /// Event handler for communicating the progress of the firmware upload
        /// to the upload tool
        /// </summary>
        event EventHandler<GUILogicalDeviceProgressEventArgs> LogicalDeviceUploadProgress;

        /// <summary>
        /// Event handler for communicating the status of the firmware upload
        /// to the upload tool
        /// </summary>
        event EventHandler<GUILogicalDeviceStatusEventArgs> LogicalDeviceUploadStatus;

        /// <summary>
        /// Event handler for communicating the status of the device connection for upload
        /// to the upload tool
        /// </summary>
        event EventHandler<GUILogicalDeviceConnectionStatusEventArgs> LogicalDeviceConnectionStatus;

        /// <summary>
        /// Event handler for communicating whether an upload is in progress or not
        /// to the upload tool
        /// </summary>
        event EventHandler<BooleanEventArgs> UploadInProgress;

        /// <summary>
        /// Event handler for communicating log messages
        /// to the upload tool
        /// </summary>
        event EventHandler<LogMessageEventArgs> LogMessage;

        /// <summary>
        /// Method for setting up the firmware upload manager
        /// This method has been separated out to 2 methods to make testing easier
        /// to be able to set the data independent of logging
        /// </summary>
        /// <param name="userSettings">The user settings object</param>
        /// <param name="createNewLogFile">True to create log file, false otherwise</param>
        void Initialize(IFirmwareUploadToolSettings userSettings, bool createNewLogFile);

        /// <summary>
        /// Method for unloading the firmware upload manager
        /// This method has been separated out to 2 methods to make testing easier
        /// to be able to set the data independent of logging
        /// </summary>
        /// <param name="closeLogFile">Flag to close the log file</param>
        /// <param name="disposeController">Flag to indicate when to dispose the controller object</param>
        void Teardown(bool closeLogFile, bool disposeController);

        #region KeyGenerator
        /// <summary>
        /// Integration method for providing an interface to the key generation plugin methods
        /// </summary>
        /// <param name="hostOrIPAddress">The host name or ip address of the device</param>
        /// <returns>The registration type for the device for the given host name or ip address</returns>
        string GetDeviceRegistrationType(string hostOrIPAddress);

        /// <summary>
        /// Integration method for providing an interface to the key generation plugin methods
        /// </summary>
        /// <param name="hostOrIPAddress">The host name or ip address of the device</param>
        /// <returns>The port number of the given device</returns>
        ushort GetDevicePort(string hostOrIPAddress);

        /// <summary>
        /// Integration method for providing an interface to the key generation plugin methods
        /// </summary>
        /// <param name="hostOrIPAddress">The host name or ip address of the device</param>
        /// <returns>The domain name</returns>
        string GetDeviceDomainName(string hostOrIPAddress);

        /// <summary>
        /// Integration method for providing an interface to the key generation plugin methods
        /// </summary>
        /// <param name="registrationType">The registration type</param>
        /// <param name="domainName">The domain name</param>
        /// <returns>The service browser object</returns>
        object GetServiceBrowser(string registrationType, string domainName);

        /// <summary>
        /// Reconfirm the service that provides the service name for a given device
        /// such as _omneo._tcp to confirm its discovery
        /// </summary>
        /// <param name="deviceName">The device name</param>
        /// <param name="registrationType">The registration type</param>
        /// <param name="domainName">The domain name</param>
        void ReconfirmService(string deviceName, string registrationType, string domainName);

        #endregion KeyGenerator

        #region File Handling
        /// <summary>
        /// Method which returns the collection of firmware image file data information
        /// </summary>
        /// <returns>The collection of firmware file information </returns>
        ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmware();
        /// <summary>
        /// Method which returns the collection of firmware image file data information
        /// </summary>
        /// <returns>The collection of firmware file information per model </returns>
        ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmware(string modelName);

        #endregion File Handling

        /// <summary>
        /// Schedule an upload for an image of a specified type to be applied to a list of device ids
        /// </summary>
        /// <param name="logicalDeviceIds">The list of logical device ids for the image</param>
        /// <param name="selectedFirmware">The selected firmware file</param>
        void ScheduleUpload(ReadOnlyCollection<UInt64> logicalDeviceIds, string selectedFirmware);

        /// <summary>
        /// The number of devices that are currently uploading
        /// </summary>
        int NumberOfDevicesUploading { get; }

        /// <summary>
        /// Gets the pre-shared key identity.  1st attempt is to get the value
        /// off of the nic, 2nd attempt is to look in the settings file
        /// </summary>
        string PskIdentity { get; }
    }
    
    /// <summary>
    /// Implemented by components that need the upload manager handed to them once it has been
    /// created.
    /// </summary>
    public interface IFirmwareUploadManagerUser
    {
        void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager);
    }
}
