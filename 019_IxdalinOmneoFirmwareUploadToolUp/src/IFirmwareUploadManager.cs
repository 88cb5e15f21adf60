using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Interfaces;
using Oca.HostInterface.Interfaces;
using System.Collections.ObjectModel;
using System;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Firmware Upload Manager interface.
    /// </summary>
    public interface IFirmwareUploadManager
    {
        /// <summary>
        /// The event raised to notify the status of an upload component when discovered.
        /// </summary>
        event EventHandler<DiscoveredDeviceEventArgs> DeviceDiscovered;

        /// <summary>
        /// The event raised to notify the status of an upload component when discovered.
        /// </summary>
        event EventHandler<DiscoveredDeviceEventArgs> FailsafeDeviceDiscovered;

        /// <summary>
        /// The event raised to notify the GUI of discovery of a physical device.
        /// </summary>
        event EventHandler<PhysicalDeviceDiscoveryEventArgs> DeviceInformationReceived;

        /// <summary>
        /// The event raised to notify the GUI of a logical device discovery event.
        /// </summary>
        event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscovered;

        /// <summary>
        /// The event raised to notify the GUI of the progress of an upload for a specific component.
        /// </summary>
        event EventHandler<GUIComponentProgressEventArgs> ComponentUploadProgress;

        /// <summary>
        /// The event raised to notify the status of an upload component.
        /// </summary>
        event EventHandler<GUIComponentStatusEventArgs> ComponentUploadStatus;

        /// <summary>
        /// The event raised to notify the GUI of the progress of an upload for a logical device.
        /// </summary>
        event EventHandler<GUILogicalDeviceProgressEventArgs> LogicalDeviceUploadProgress;

        /// <summary>
        /// The event raised to notify the status of a logical device upload.
        /// </summary>
        event EventHandler<GUILogicalDeviceStatusEventArgs> LogicalDeviceUploadStatus;

        /// <summary>
        /// The event raised to notify the status of a logical device upload.
        /// </summary>
        event EventHandler<GUILogicalDeviceConnectionStatusEventArgs> LogicalDeviceConnectionStatus;

        /// <summary>
        /// The event raised to notify if an upload is in progress.
        /// </summary>
        event EventHandler<BooleanEventArgs> UploadInProgress;

        /// <summary>
        /// The event raised to notify a log message from the host interface
        /// </summary>
        event EventHandler<LogMessageEventArgs> LogMessage;

        /// <summary>
        /// Get the supported components supported by the plugins
        /// </summary>
        ReadOnlyCollection<OcpComponent> SupportedComponents { get; }

        /// <summary>
        /// Get the supported components supported by this manager / plugins.
        /// </summary>
        ReadOnlyCollection<OmneoComponent> SupportedOmneoComponents { get; }

        /// <summary>
        /// Get the number of devices this plugin manager is currently able to upload.
        /// </summary>
        int NumberOfDevicesUploading { get; }

        /// <summary>
        /// The PSK identity, populated after Initialize()
        /// </summary>
        string PskIdentity { get; }

        /// <summary>
        /// Initialize class after construction.
        /// </summary>
        void Initialize(IFirmwareUploadToolSettings userSettings, bool createNewLogFile);

        /// <summary>
        /// Tear down call.
        /// </summary>
        void Teardown(bool closeLogFile, bool disposeController);

        /// <summary>
        /// Get the registration type from the DNS-SD service
        /// </summary>
        /// <param name="hostOrIPAddress">host or ip address</param>
        /// <returns>the registration type</returns>
        string GetDeviceRegistrationType(string hostOrIPAddress);

        /// <summary>
        /// Retrieves the port
        /// </summary>
        /// <param name="hostOrIPAddress">host or ip address</param>
        /// <returns>the port</returns>
        UInt16 GetDevicePort(string hostOrIPAddress);

        /// <summary>
        /// Retrieves the domain name
        /// </summary>
        /// <param name="hostOrIPAddress">host or ip address</param>
        /// <returns>the domain name</returns>
        string GetDeviceDomainName(string hostOrIPAddress);

        /// <summary>
        /// Retrieves the service browser object
        /// </summary>
        /// <param name="registrationType">the registration type</param>
        /// <param name="domainName">the domain name</param>
        /// <returns>the service browser object or null of not supported.</returns>
        object GetServiceBrowser(string registrationType, string domainName);

        /// <summary>
        /// Reconfirms the host or Ip address with the service
        /// </summary>
        /// <param name="deviceName">the device name / host name or ip address</param>
        /// <param name="registrationType">the registration type</param>
        /// <param name="domainName">the service domain</param>
        void ReconfirmService(string deviceName, string registrationType, string domainName);

        /// <summary>
        /// Get the supported firmware images
        /// </summary>
        ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmware();

        /// <summary>
        /// Get the supported firmware images for a model. Only use if more than one model found
        /// </summary>
        /// <param name="modelName">the model name to find - found using in memory device name hostname=model</param>
        ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmware(string modelName);

        /// <summary>
        /// Schedule updates.
        /// </summary>
        /// <param name="logicalDeviceIds">The logical device's ID</param>
        /// <param name="selectedFirmware">The hash key for the selected firmware in the manager.</param>
        void ScheduleUpload(ReadOnlyCollection<UInt64> logicalDeviceIds, string selectedFirmware);
    }

    /// <summary>
    /// Firmware Upload Manager interface used for the plugin
    /// </summary>
    public interface IFirmwareUploadManagerUser
    {
        /// <summary>
        /// Set the firmware upload maanaged to this user
        /// </summary>
        void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager);
    }
}
