using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.FirmwareImageHandling;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.HostInterface.Windows;
using Ixdalin.Omneo.Interfaces;
using Oca.HostInterface.Interfaces;
using Oca.HostInterface.Windows;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Ocf;
using Oca.Ocp1;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Threading;
using static Oca.HostInterface.Interfaces.OcfHostInterface;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// FirmwareUploadManager. initialize components, handle events and trace level settings
    /// </summary>
    public class FirmwareUploadManager : BaseClass, IFirmwareUploadManager
    {
        #region Constants

        /// <summary>the minimum waiting time in ms - time to decide to act as fail-safe controller</summary>
        private const int FAIL_SAFE_MINUMUM_WAIT_TIME = 10000;

        /// <summary>the maximum waiting time to decide to act as fail-safe controller</summary>
        private const int FAIL_SAFE_MAXIMUM_WAIT_TIME = 30000;

        /// <summary>the (arbitrary) time to reconfirm fail-safe mode services in standby mode</summary>
        private const int FAIL_SAFE_RECONFIRM_TIME = 120000;

        /// <summary>message buffer size of the controller (128k), local to factory Node</summary>
        private const UInt32 MESSAGE_BUFFER_SIZE = 0x20000;

        /// <summary>the configuration file used by the host interface</summary>
        private const string CONFIG_FILE_NAME = "FirmwareUploadHIConfig.ini";

        /// <summary>fail-safe registration type</summary>
        private const string FAIL_SAFE_REGISTRATION_TYPE = "_omneo-failsafe._udp";

        /// <summary>part of fail-safe host name that identifies a device is CAP2 capable</summary>
        private const string FAILSAFE_REG_CAP2_PREFIX = "CAP2";

        #endregion Constants


        /// <summary>
        /// the possible states of the fail-safe detector - InitialBrowse, Register, ProbeOther, StandBy
        /// </summary>
        private enum FailsafeBrowserState
        {
            InitialBrowse = 0,
            Register = 1,
            ProbeOther = 2,
            StandBy = 3
        }


        #region All component events

        /// <summary>
        /// notify subscribers on device discovery
        /// </summary>
        public event EventHandler<DiscoveredDeviceEventArgs> DeviceDiscovered;

        /// <summary>
        /// notify subscribers on fail-safe device discovery
        /// </summary>
        public event EventHandler<DiscoveredDeviceEventArgs> FailsafeDeviceDiscovered;

        /// <summary>
        /// notify subscribers on updated device info
        /// </summary>
        public event EventHandler<PhysicalDeviceDiscoveryEventArgs> DeviceInformationReceived;

        /// <summary>
        /// notify subscribers on logical device discovery
        /// </summary>
        public event EventHandler<LogicalDeviceDiscoveryEventArgs> LogicalDeviceDiscovered;

        /// <summary>
        /// notify subscribers on component upload progression update
        /// </summary>
        public event EventHandler<GUIComponentProgressEventArgs> ComponentUploadProgress;

        /// <summary>
        /// notify subscribers on updated status of an uploaded component
        /// </summary>
        public event EventHandler<GUIComponentStatusEventArgs> ComponentUploadStatus;

        /// <summary>
        /// notify subscribers on logical device upload progress
        /// </summary>
        public event EventHandler<GUILogicalDeviceProgressEventArgs> LogicalDeviceUploadProgress;

        /// <summary>
        /// notify subscribers on updated logical device upload status
        /// </summary>
        public event EventHandler<GUILogicalDeviceStatusEventArgs> LogicalDeviceUploadStatus;

        /// <summary>
        /// notify subscribers on updated logical device connection status
        /// </summary>
        public event EventHandler<GUILogicalDeviceConnectionStatusEventArgs> LogicalDeviceConnectionStatus;

        /// <summary>
        /// notify subscribers on updates in progress
        /// </summary>
        public event EventHandler<BooleanEventArgs> UploadInProgress;

        /// <summary>
        /// notify subscribers on log traces
        /// </summary>
        public event EventHandler<LogMessageEventArgs> LogMessage;
        #endregion All component events


        #region All component interface

        /// <summary>
        /// Supported components, to filter upload components
        /// </summary>
        public ReadOnlyCollection<OcpComponent> SupportedComponents
        {
            get
            {
                List<OcpComponent> temp = new List<OcpComponent>();
                // Each supported component is converted to the OCP component type into a new list.
                // Callers get a snapshot that does not follow later changes.
                foreach (OmneoComponent value in m_firmwareUploadController.SupportedComponents)
                {
                    temp.Add((OcpComponent)value);
                }

                return new ReadOnlyCollection<OcpComponent>(temp);
            }
        }

        /// <summary>
        /// Supported components, to filter upload components
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> SupportedOmneoComponents
        {
            get
            {
                return m_firmwareUploadController.SupportedComponents;
            }
        }


        /// <summary>
        /// the number of devices in active upload state
        /// </summary>
        public int NumberOfDevicesUploading
        {
            get
            {
                int result = 0;
                // Returns 0 before Initialize, when no status tracking exists.
                if (m_deviceStatus != null)
                {
                    result = m_deviceStatus.DevicesUploading;
                }

                return result;
            }
        }

        /// <summary>
        /// Gets chosen OMNEO PSK Identity.
        /// </summary>
        public string PskIdentity
        {
            get
            {
                // Valid only after Initialize has set the settings.
                return m_userSettings.SelectedIdentity;
            }
        }

        /// <summary>
        /// Create the manager
        /// </summary>
        /// <param name="controller">the firmware upload controller</param>
        /// <param name="failsafeUpdater">the fail-safe updater</param>
        /// <param name="failsafeDirs">the fail-safe image directories</param>
        /// <param name="dnsSuffix">the domain name suffix</param>
        public FirmwareUploadManager(IFirmwareUploadController controller, IFailsafeUpdater failsafeUpdater, ICollection<string> failsafeDirs, string dnsSuffix)
        {
            m_firmwareUploadController = controller;
            m_failsafeUpdater = failsafeUpdater;
            m_failsafeDirs = failsafeDirs;
            m_dnsSuffix = dnsSuffix;
            m_bFailsafeInitialized = false;
        }

        /// <summary>
        /// Initialize object, subscribe to Logical and Physical device updates
        /// Initialize others
        /// This should be done explicitly from main view after GUI has been initialized
        /// </summary>
        /// <param name="userSettings">User settings.</param>
        /// <param name="createNewLogFile">Identifier if new log file should be created or if existing one should be used.</param>
        public void Initialize(IFirmwareUploadToolSettings userSettings, bool createNewLogFile)
        {
            m_userSettings = userSettings;

            // Controller events are wired before the OCA stack starts, so no early progress or
            // status is lost. Their handlers rely on the device status and administration created
            // below.
            m_firmwareUploadController.UploadProgress += OnControllerComponentUploadProgress;
            m_firmwareUploadController.UploadStatus += OnControllerComponentUploadStatus;

            #region Log and trace

            // With createNewLogFile false, no file logger is created here. Messages then reach the
            // file only if a logger already exists.
            if (createNewLogFile)
            {
                // log and trace to file (the file logger makes the folder itself)

                m_fileLogger = new FileLogger(m_logLocation, OCA_LOG_PREFIX);

                // display the dll version
                Assembly executingAssembly = Assembly.GetExecutingAssembly();

                try
                {
                    FileVersionInfo info = FileVersionInfo.GetVersionInfo(executingAssembly.Location);

                    m_fileLogger.AddLogMessage(String.Format(CultureInfo.InvariantCulture, "Firmware Upload Tool v{0}", info.FileVersion));
                }
                catch (FileNotFoundException)
                {
                    // the version cannot be determined without the file
                }
            }


            #endregion Log and trace

            m_ocfFactory = new OcfHostInterfaceWindowsFactory(Assembly.GetEntryAssembly(), OmneoModel.CreateIxdalinModelGUID(OmneoModel.FirmwareUploadToolModelId).ToUint64(), null, ENTROPY, CONFIG_FILE_NAME);
            m_ocp1Factory = new Ocp1HostInterfaceWindowsFactory();
            m_omneoFactory = new OmneoHostInterfaceWindowsFactory();

            // OCF must be initialized before the controller and before the OCP1 and Omneo host
            // interfaces, which depend on it.
            OcfHostInterface.Instance.Initialize(m_ocfFactory, 0, 0, 0, 0); // ocf
            SetLogLevel(Oca.HostInterface.Interfaces.LogLevel.Error | Oca.HostInterface.Interfaces.LogLevel.Warning | Oca.HostInterface.Interfaces.LogLevel.Info); //OCA: low trace level, only error messages and main project flow trace

            OcfHostInterface.Instance.LogMessage += OnLogMessage;

            ((FirmwareUploadController)m_firmwareUploadController).Initialize(m_userSettings.MaxConcurrentUploads);

            Ocp1HostInterface.Instance.Initialize(m_ocp1Factory, 0, 0, 0, SupportedIpControlNetwork.Ipv4AndIpv6);
            OmneoHostInterface.Instance.Initialize(m_omneoFactory, 0, 0);


            ((OcpCommandHandler)OcpCommandHandlerController.Instance).Initialize(MESSAGE_BUFFER_SIZE); // internal API communication to local directory, so it just needs to be a 'reasonable' buffer
            // Heartbeat for the command handlers, the same value as for the OCA handler below.
            OcpCommandHandlerController.Instance.HeartbeatTime = 30;

            OcaDeviceBuilder nodeBuilder = new OcaDeviceBuilder();
            m_director = new OcaDirector(nodeBuilder, 0, OcaBoolean.FALSE, OcaBoolean.FALSE);
            m_director.ConstructObjects();


            // OCA Network specific stuff
            List<string> failSafeDirs = new List<string>();
            List<Ocp1NetworkSystemInterfaceID> sysIFs = new List<Ocp1NetworkSystemInterfaceID>();
            List<OmneoDeviceType> devs = new List<OmneoDeviceType>();
            devs.Add(OmneoDeviceType.Undefined);
            sysIFs.Add(new Ocp1NetworkSystemInterfaceID((uint)m_userSettings.NetworkInterfaceIndex));
            m_network = new OmneoOcp1Network(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, OcaBoolean.TRUE, sysIFs, failSafeDirs, OcaBoolean.FALSE, devs);
            OcaBlock.RootBlock.AddObject(m_network);
            // Startup runs only if Initialize succeeded. Otherwise the network stays added but
            // inactive.
            if (OcaBoolean.FALSE != m_network.Initialize(0, 0, 0, MESSAGE_BUFFER_SIZE))
            {
                m_network.Startup();
            }

            ((OcaCommandHandler)OcaCommandHandlerController.Instance).Initialize(MESSAGE_BUFFER_SIZE); // MESSAGE_BUFFER_SIZE should be enough for any Ocp.1 traffic
            OcaCommandHandlerController.Instance.HeartbeatTime = 30;

            // Status handlers are subscribed before Initialize so that its first events reach
            // subscribers.
            m_deviceStatus = new DeviceStatus();
            m_deviceStatus.LogicalDeviceUploadStatus += OnLogicalDeviceUploadStatus;
            m_deviceStatus.LogicalDeviceConnectionStatus += OnLogicalDeviceConnectionStatus;
            m_deviceStatus.LogicalDeviceUploadProgress += OnLogicalDeviceUploadProgress;
            m_deviceStatus.ComponentUploadStatus += OnComponentUploadStatus;
            m_deviceStatus.ComponentUploadProgress += OnComponentUploadProgress;
            m_deviceStatus.PhysicalDeviceUploadFinished += OnPhysicalDeviceUploadFinished;
            m_deviceStatus.UploadInProgress += OnUploadInProgress;
            m_deviceStatus.Initialize();

            m_deviceAdministration = new DeviceAdministration();
            m_deviceAdministration.LogicalDeviceDiscovered += OnLogicalDeviceDiscovered;
            // The administration is created before discovery starts, because discovery events look
            // devices up in it.
            m_deviceAdministration.Initialize(m_userSettings.ImageFolders, m_userSettings.IncludeImageSubDirs);

            m_deviceInformation = new DeviceInformation(this);
            m_deviceInformation.DeviceInformationReceived += OnDeviceInformationReceived;
            m_deviceInformation.Initialize();

            m_deviceDiscoveredPool = new ManagedThreadPool(5);

            m_deviceDiscovery = new DeviceDiscovery();
            m_deviceDiscovery.DeviceDiscovered += OnDeviceDiscovered;
            m_deviceDiscovery.Initialize((uint)m_userSettings.NetworkInterfaceIndex, m_dnsSuffix, m_userSettings.UseSecureConnection);

            // The queue exists before the scheduler thread starts, since the thread reads it right
            // away.
            m_scheduledFirmwareQueue = new BlockingQueue<FirmwareUploadScheduleItem>();
            m_uploadSchedulerThread = new Thread(UploadScheduler);
            m_uploadSchedulerThread.Name = "UploadScheduler";
            m_uploadSchedulerThread.Start();

            // Detection runs only with a fail-safe updater, and only one thread is ever started
            // per manager.
            if (null == m_failsafeDetectionThread && null != m_failsafeUpdater)
            {
                m_failsafeDetectionThread = new Thread(FailsafeDetection);
                m_failsafeDetectionThread.Name = "FailsafeDetection";
                m_failsafeDetectionThread.Start();
            }

            // done
            Version assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version;
            LogInfo(String.Format(CultureInfo.InvariantCulture, "FirmwareUploadManager {0}.{1:D2}.{2:D4} initialized", assemblyVersion.Major, assemblyVersion.Minor, assemblyVersion.Build));
        }

        /// <summary>
        /// Tear down the manager.
        /// This should be done explicitly after all threads are closed
        /// </summary>
        /// <param name="closeLogFile">Boolean value indicating if log file should be closed.</param>
        /// <param name="disposeController">Boolean value indicating if controller should be disposed.</param>
        public void Teardown(bool closeLogFile, bool disposeController)
        {
            // Clearing the run flags first lets both worker loops end on their next check, before
            // their resources are released below.
            m_bUploadSchedulerRunning = false;

            m_bFailsafeDetectionRunning = false;

            if (null != m_deviceDiscovery)
            {
                // Discovery is unsubscribed before the info component is torn down, so a late
                // event cannot reach a handler whose collaborators are gone.
                m_deviceDiscovery.DeviceDiscovered -= OnDeviceDiscovered;
            }

            if (null != m_deviceInformation)
            {
                m_deviceInformation.Teardown();
                m_deviceInformation = null;
            }

            ((OcaCommandHandler)OcaCommandHandlerController.Instance).Shutdown();

            if (null != m_deviceDiscovery)
            {
                m_deviceDiscovery.Teardown();
                m_deviceDiscovery = null;
            }

            if (null != m_deviceDiscoveredPool)
            {
                m_deviceDiscoveredPool.Terminate();
                m_deviceDiscoveredPool.Dispose();
                m_deviceDiscoveredPool = null;
            }

            // The updater is shut down only if it was initialized, and the flag is cleared so the
            // detection thread does not shut it down a second time.
            if (null != m_failsafeUpdater)
            {
                if (m_bFailsafeInitialized)
                {
                    m_failsafeUpdater.Shutdown();
                }

                m_bFailsafeInitialized = false;
            }

            if (null != m_uploadSchedulerThread)
            {
                // Closing the queue releases a scheduler blocked in Dequeue. Otherwise the join
                // would always time out.
                m_scheduledFirmwareQueue.Close();

                // The thread gets one second to finish the current item and is then aborted.
                if (!m_uploadSchedulerThread.Join(1000))
                {
                    m_uploadSchedulerThread.Abort();
                }

                m_uploadSchedulerThread = null;
            }

            if (null != m_failsafeDetectionThread)
            {
                // 2500 ms covers the 100 ms poll and the cleanup of the browser and registration
                // services.
                if (!m_failsafeDetectionThread.Join(2500))
                {
                    m_failsafeDetectionThread.Abort();
                }

                m_failsafeDetectionThread = null;
            }

            if (null != m_failsafeUpdater && m_bFailsafeInitialized)
            {
                m_failsafeUpdater.Shutdown();
                m_bFailsafeInitialized = false;
            }

            if (null != m_deviceStatus)
            {
                m_deviceStatus.LogicalDeviceUploadStatus -= OnLogicalDeviceUploadStatus;
                m_deviceStatus.LogicalDeviceConnectionStatus -= OnLogicalDeviceConnectionStatus;
                m_deviceStatus.LogicalDeviceUploadProgress -= OnLogicalDeviceUploadProgress;
                m_deviceStatus.ComponentUploadStatus -= OnComponentUploadStatus;
                m_deviceStatus.ComponentUploadProgress -= OnComponentUploadProgress;
                m_deviceStatus.PhysicalDeviceUploadFinished -= OnPhysicalDeviceUploadFinished;
                m_deviceStatus.UploadInProgress -= OnUploadInProgress;
                m_deviceStatus.Teardown();
            }

            // we have to shutdown the network before the network plugins are shutdown
            if (null != m_network)
            {
                // The network is shut down and removed from the root block before the director
                // destroys objects. Disposal comes after both.
                m_network.Shutdown();
                m_network.Teardown();
                OcaBlock.RootBlock.RemoveObject(m_network.ObjectNumber);
            }

            if (null != m_director)
            {
                m_director.DestructObjects();
            }

            if (null != m_network)
            {
                m_network.Dispose();
                m_network = null;
            }

            // done
            ((OcpCommandHandler)OcpCommandHandlerController.Instance).Shutdown();
            ((OcpCommandHandler)OcpCommandHandlerController.Instance).Dispose();
            ((OcaCommandHandler)OcaCommandHandlerController.Instance).Dispose();
            // Host interfaces are terminated in the reverse order of Initialize: Omneo, then OCP1,
            // then OCF. Each factory is disposed after its interface.
            OmneoHostInterface.Instance.Terminate();
            OmneoHostInterface.Instance.Dispose();
            if (null != m_omneoFactory)
            {
                m_omneoFactory.Dispose();
            }
            Ocp1HostInterface.Instance.Terminate();
            Ocp1HostInterface.Instance.Dispose();
            if (null != m_ocp1Factory)
            {
                m_ocp1Factory.Dispose();
            }

            OcfHostInterface.Instance.Terminate();
            OcfHostInterface.Instance.Dispose();
            if (null != m_ocfFactory)
            {
                m_ocfFactory.Dispose();
            }

            if (null != m_firmwareUploadController)
            {
                ((FirmwareUploadController)m_firmwareUploadController).Teardown();
                m_firmwareUploadController.UploadProgress -= OnControllerComponentUploadProgress;
                m_firmwareUploadController.UploadStatus -= OnControllerComponentUploadStatus;

                if (disposeController)
                {
                    ((FirmwareUploadController)m_firmwareUploadController).Dispose();
                    m_firmwareUploadController = null;
                }
            }

            if (closeLogFile)
            {
                if (null != m_fileLogger)
                {
                    m_fileLogger.Shutdown();
                }
            }

            // A null queue makes later ScheduleUpload calls log instead of enqueueing.
            m_scheduledFirmwareQueue = null;
        }
        #endregion All component interface


        #region Gui interface

        /// <summary>
        /// Schedules upload of devices, handled in a separate thread
        /// </summary>
        /// <param name="logicalDeviceIds">The logical device ids to upload to</param>
        /// <param name="selectedFirmware">the firmware image filename to upload</param>
        public void ScheduleUpload(ReadOnlyCollection<ulong> logicalDeviceIds, string selectedFirmware)
        {
            // Before Initialize, or after Teardown, the request is dropped and logged rather than
            // queued.
            if (null != m_scheduledFirmwareQueue)
            {
                m_scheduledFirmwareQueue.Enqueue(new FirmwareUploadScheduleItem(logicalDeviceIds, selectedFirmware));
            }
            else
            {
                LogInfo("Upload scheduler not running");
            }
        }

        /// <summary>
        /// Get the discovered FirmwareImages known to the device admin.
        /// </summary>
        /// <returns>list with available device firmware</returns>
        public ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmware()
        {
            // Null, not empty, before Initialize.
            ReadOnlyCollection<FirmwareImageFileInfo> result = null;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.AvailableFirmware;
            }

            return result;
        }

        /// <summary>
        /// Get the FirmwareImageFiles for a specifically given model identified by the given <paramref name="modelName"/> known to the device admin.
        /// </summary>
        /// <param name="modelName">modelname of logical device</param>
        /// <returns>list with available device firmware image files for the given model</returns>
        public ReadOnlyCollection<FirmwareImageFileInfo> GetAvailableFirmware(string modelName)
        {
            ReadOnlyCollection<FirmwareImageFileInfo> result = null;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetAvailableFirmwareByModel(modelName);
            }

            return result;
        }

        /// <summary>
        /// Get the leading model of a given product.
        /// </summary>
        public ulong GetLeadingModelId(ulong modelId)
        {
            // 0 means unknown or not initialized. The other lookups below follow the same rule,
            // with 0, null or an empty string.
            ulong result = 0;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetLeadingModelId(modelId);
            }

            return result;
        }

        /// <summary>
        /// Get the physical device Id by its ip- or hostname, in the form of a mac address
        /// </summary>
        public ulong GetPhysicalDeviceIdByHostName(string hostName)
        {
            ulong result = 0;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetPhysicalDeviceIdByHostName(hostName);
            }

            return result;
        }

        /// <summary>
        /// Get the leading model id of a specific logical device.
        /// ATTENTION: this method will also be called after the completion of a firmware upload of a device in failsafe to check the firmware result 
        /// (with a logicalDeviceId delivered by a DeviceStatus event). Then the model could have changed by the just finished upload, so no 
        /// hardcoded mapping from logical to leading model is possible
        /// </summary>
        public ulong GetLeadingModelIdByLogicalDeviceId(ulong logicalDeviceId)
        {
            ulong result = 0;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetLeadingModelIdByLogicalDeviceId(logicalDeviceId);
            }

            return result;
        }

        /// <summary>
        /// Get model ids by the given model name.
        /// </summary>
        public ulong[] GetModelIdsByModelName(string modelName)
        {
            ulong[] result = null;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetModelIdsByModelName(modelName);
            }

            return result;
        }

        /// <summary>
        /// Get the logical device id  for a specific physical device.
        /// ATTENTION: this method will also be called after the completion of a firmware upload of a device in failsafe to check the firmware result 
        /// (with a physicalDeviceId delivered by a DeviceStatus event). Then the registrationType, deviceName, deviceDomain, hostOrIPAddress and eventually even 
        /// the whole device could have changed by the just finished upload, so no caching is possible
        /// </summary>
        public ulong GetLogicalDeviceId(ulong physicalDeviceId)
        {
            ulong result = 0;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetLogicalDeviceIdByPhysicalId(physicalDeviceId);
                // 0 means no mapping was found. It is logged here, so callers after a fail-safe
                // upload can see why.
                if (0 == result)
                {
                    LogWarning("Failed to find logical device for physical device {0}", physicalDeviceId);
                }
            }

            return result;
        }

        /// <summary>
        /// Get OMNEO device registration type used, identified by host or IP
        /// </summary>
        public string GetDeviceRegistrationType(string hostOrIPAddress)
        {
            string result = string.Empty;

            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetDeviceRegistrationType(hostOrIPAddress);
            }

            return result;
        }

        /// <summary>
        /// Get OMNEO device port in use, identified by host or IP
        /// </summary>
        public ushort GetDevicePort(string hostOrIPAddress)
        {
            ushort result = 0;

            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetDevicePort(hostOrIPAddress);
            }

            return result;
        }

        /// <summary>
        /// Get OMNEO device domain name, identified by host or IP
        /// </summary>
        public string GetDeviceDomainName(string hostOrIPAddress)
        {
            string result = string.Empty;
            if (null != m_deviceAdministration)
            {
                result = m_deviceAdministration.GetDeviceDomainName(hostOrIPAddress);
            }

            return result;
        }

        /// <summary>
        /// reconfirm a service
        /// </summary>
        public void ReconfirmService(string deviceName, string registrationType, string domainName)
        {
            if (null != m_deviceDiscovery)
            {
                m_deviceDiscovery.ReconfirmService(deviceName, registrationType, domainName);
            }
        }

        /// <summary>
        /// Get service browser, wrapper for DeviceDiscovery and its ServiceBrowser
        /// </summary>
        /// <param name="registrationType">DNS-SD registration type</param>
        /// <param name="domainName">DNS-SD domain name</param>
        public object GetServiceBrowser(string registrationType, string domainName)
        {
            object result = null;
            if (m_deviceDiscovery != null)
            {
                result = m_deviceDiscovery.GetServiceBrowser(registrationType, domainName);
            }

            return result;
        }

        /// <summary>
        /// reconfirm all
        /// </summary>
        public void ReconfirmAll()
        {
            if (null != m_deviceDiscovery)
            {
                m_deviceDiscovery.ReconfirmAll();
            }
        }

        /// <summary>
        /// Asserts whether a device resides in bootloader state or not
        /// </summary>
        public bool IsDeviceInBootloader(string hostName)
        {
            bool result = false;

            if (null != m_deviceAdministration)
            {
                // A host name that is not known maps to 0. Looking that up yields no device, and
                // the result stays false.
                ulong physicalId = GetPhysicalDeviceIdByHostName(hostName);
                PhysicalDevice theDevice = m_deviceAdministration.GetPhysicalDevice(physicalId);
                if (null != theDevice)
                {
                    result = theDevice.IsInBootloader;
                }
            }

            return result;
        }

        #endregion Gui interface


        #region Internal event handlers

        /// <summary>
        /// Pass device discovery to the handling pool
        /// </summary>
        private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            // Discovery callbacks are handed to a pool of 5 threads, so slow device info requests
            // do not block the discovery source. Several events can therefore be handled at the
            // same time.
            m_deviceDiscoveredPool.Execute(HandleDeviceDiscovered, new object[] { sender, e });


        }

        /// <summary>
        /// Pass device discovery to subscriber
        /// </summary>
        private void HandleDeviceDiscovered(params object[] args)
        {
            // The pool passes arguments as an object array. The order is sender then event args,
            // as packed in OnDeviceDiscovered.
            object sender = args[0];
            DiscoveredDeviceEventArgs e = args[1] as DiscoveredDeviceEventArgs;
            try
            {
                if (null != sender && null != e)
                {
                    if (e.Added)
                    {
                        LogInfo("[{0}] Device discovered: {1}.{2} {3} ({4}:{5})", e.DeviceSpecific, e.FullName, e.RegistrationType, e.HostName, e.HostIpAddress, e.Port);

                        bool GetDeviceInfo = true;

                        // for devices that we know we need to confirm that they are working if required for upload
                        ulong physicalDeviceId = m_deviceAdministration.GetPhysicalDeviceIdByHostName(e.HostName);
                        // A zero id means the device is unknown. New devices skip the store update
                        // and the busy check, and go straight to the info request.
                        ulong logicalDeviceId = m_deviceAdministration.GetLogicalDeviceIdByPhysicalId(physicalDeviceId);

                        // update the device information in our domain database
                        if (0 != physicalDeviceId)
                        {
                            // Updates to the physical device store are serialized. The discovery
                            // pool, the device information events and the scheduler all write or
                            // read it.
                            lock (m_deviceAdministrationPhysicalDeviceUpdateLocker)
                            {
                                if (m_userSettings.UseSecureConnection)
                                {
                                    //if OCA service is offered and is OCA device
                                    if ("_ocp._tcp.".Equals(e.RegistrationType, StringComparison.OrdinalIgnoreCase) || "_ocp-updt._tcp.".Equals(e.RegistrationType, StringComparison.OrdinalIgnoreCase))
                                    {
                                        //propagate the secure device port of the OCA device
                                        m_deviceAdministration.UpdatePhysicalDevice(physicalDeviceId, e.HostName, e.HostIpAddress, (ushort)(e.Port + 1), e.Name, e.RegistrationType, e.DomainName);
                                    }
                                    else
                                    {
                                        m_deviceAdministration.UpdatePhysicalDevice(physicalDeviceId, e.HostName, e.HostIpAddress, e.Port, e.Name, e.RegistrationType, e.DomainName);
                                    }
                                }
                                else
                                {
                                    m_deviceAdministration.UpdatePhysicalDevice(physicalDeviceId, e.HostName, e.HostIpAddress, e.Port, e.Name, e.RegistrationType, e.DomainName);
                                }
                            }
                        }

                        if (0 != logicalDeviceId && 0 != physicalDeviceId)
                        {
                            // A device in the middle of an upload is not queried again, so the
                            // upload connection is left undisturbed.
                            if (m_deviceStatus.IsLogicalDeviceBusyUploading(logicalDeviceId))
                            {
                                GetDeviceInfo = false;

                                LogInfo("[{0}] Skip getting device info of previously known device as it is uploading: {1} {2}:{3}", e.DeviceSpecific, e.FullName, e.HostIpAddress, e.Port);
                            }
                            else
                            {
                                LogInfo("[{0}] Not uploading getting info of previously known device: {1} {2}:{3}", e.DeviceSpecific, e.FullName, e.HostIpAddress, e.Port);
                            }
                        }

                        // retrieve additional communication information
                        if (GetDeviceInfo && null != m_deviceInformation)
                        {
                            OcaUint64 modelId = 0;
                            string serialNumber = string.Empty;
                            foreach (string rec in e.TxtRecord)
                            {
                                // OCA service offered
                                if (rec.StartsWith("modelGUID", StringComparison.OrdinalIgnoreCase) || modelId == 0 && rec.StartsWith("modelid", StringComparison.OrdinalIgnoreCase))
                                {
                                    try
                                    {
                                        // Takes the text after the first '='. A record with no '='
                                        // throws IndexOutOfRangeException, which is not caught
                                        // here and ends up in the outer catch.
                                        string theValue = rec.Split(new char[] { '=' })[1];

                                        if (rec.StartsWith("modelid", StringComparison.OrdinalIgnoreCase))
                                        {
                                            // A modelid is a 32-bit hex model code that is widened
                                            // into a full manufacturer model GUID. A modelGUID
                                            // record is already the 64-bit value in hex.
                                            modelId = OmneoModel.CreateIxdalinModelGUID(Convert.ToUInt32(theValue, 16)).ToUint64();
                                        }
                                        else
                                        {
                                            modelId = Convert.ToUInt64(theValue, 16);
                                        }
                                    }
                                    catch (ArgumentException)
                                    {
                                        modelId = 0;
                                    }
                                    catch (OverflowException)
                                    {
                                        modelId = 0;
                                    }
                                    catch (FormatException)
                                    {
                                        modelId = 0;
                                    }
                                }

                                if (string.IsNullOrEmpty(serialNumber) && rec.StartsWith("serialNumber", StringComparison.OrdinalIgnoreCase))
                                {
                                    // Only the first serialNumber record is used. It is split on
                                    // '=', the same as the model records.
                                    serialNumber = rec.Split(new char[] { '=' })[1];
                                }
                            }

                            OcaModelGUID guid = new OcaModelGUID(modelId);
                            uint hwRevision = 0;
                            // A hardware revision is passed only for models with this manufacturer
                            // code. Otherwise it stays 0.
                            if (guid.MfrCodeAsUInt32 == OmneoModel.IxdalinManufacturerCode)
                            {
                                hwRevision = guid.ModelCodeAsUInt32;
                            }

                            m_deviceInformation.RequestDeviceInfo(e.DeviceSpecific, e.Name, e.HostName, e.HostIpAddress, e.Port, e.RegistrationType, e.DomainName, m_userSettings.UseSecureConnection, m_userSettings.SelectedIdentity, hwRevision, serialNumber);
                        }
                    }
                    else
                    {
                        LogInfo("[{0}] Device removed: {1} {2}({3}):{4}", e.DeviceSpecific, e.FullName, e.HostIpAddress, e.HostName, e.Port);

                        //check whether device should be actually gone from our database, it could be uploading with a different registration type
                        ulong physicalDeviceId = m_deviceAdministration.GetPhysicalDeviceIdByHostName(e.HostName);
                        ulong logicalDeviceId = m_deviceAdministration.GetLogicalDeviceIdByPhysicalId(physicalDeviceId);

                        if (0 != logicalDeviceId && 0 != physicalDeviceId)
                        {
                            // A removal is ignored while the logical device is uploading. The
                            // device can disappear and reappear under another registration type
                            // during the upload, and dropping it would lose its status.
                            if (!m_deviceStatus.IsLogicalDeviceBusyUploading(logicalDeviceId))
                            {
                                LogInfo(string.Concat("[{0}] Not uploading, remove device: {1} {2}:{3} {4}"), e.DeviceSpecific, e.FullName, e.HostIpAddress, e.Port, e.RegistrationType);

                                // do not remove a device from the database while actively uploading
                                if (null != m_deviceAdministration)
                                {
                                    lock (m_deviceAdministrationPhysicalDeviceUpdateLocker)
                                    {
                                        m_deviceAdministration.RemovePhysicalDevice(e.HostName, e.RegistrationType);
                                    }
                                }
                            }
                            else
                            {
                                LogInfo("[{0}] Uploading, do not remove device: {1} {2}:{3}", e.DeviceSpecific, e.FullName, e.HostIpAddress, e.Port);
                            }
                        }
                    }

                    // Devices announcing the fail-safe service type are passed on for both
                    // additions and removals. Those whose host name starts with CAP2 are also
                    // registered with the fail-safe updater.
                    if ("_dante-safe._udp.".Equals(e.RegistrationType, StringComparison.OrdinalIgnoreCase))
                    {
                        // CAP2 fail-safe devices are told to the failsafeUpdater
                        if (e.HostName.StartsWith(FAILSAFE_REG_CAP2_PREFIX, StringComparison.Ordinal) && null != m_failsafeUpdater)
                        {
                            m_failsafeUpdater.AddFailsafeDevice(e.HostName);
                        }

                        FailsafeDeviceDiscovered?.Invoke(sender, e);
                    }

                    DeviceDiscovered?.Invoke(sender, e);
                }
                else
                {
                    LogError("HandleDeviceDiscovered called with invalid parameters");
                }
            }
#pragma warning disable CA1031 //broad exception catching is safe here, as it can never break smaller or go to an undefined state
            catch (Exception ex)
#pragma warning restore CA1031
            {
                LogError("EX: HandleDeviceDiscovered failed {0} {1} {2}", ex.Source, ex.StackTrace, ex.Message);
            }
        }

        /// <summary>
        /// Update physical device administration and bubble up
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnDeviceInformationReceived(object sender, PhysicalDeviceDiscoveryEventArgs e)
        {
            LogInfo("[{0}] Device information: {1} model:{2} s/n:{3} MAC:{4}", e.DiscoveredDevice.DeviceSpecific, e.DiscoveredDevice.DeviceName, e.DiscoveredDevice.ModelId, e.DiscoveredDevice.SerialNumber, UploadHelpers.MACAddressUInt64ToString(e.DiscoveredDevice.MACaddress));

            if (null != m_deviceAdministration)
            {
                //reconfirm any device that went into or came out of fail-safe in another domain
                PhysicalDevice inStore = m_deviceAdministration.GetPhysicalDevice(e.DiscoveredDevice.MACaddress);
                // Reconfirms only when both the domain and the registration type changed. This is
                // the pattern of a device entering or leaving fail-safe, and it clears its old
                // record from discovery.
                if (null != inStore && inStore.DomainName != e.DiscoveredDevice.DomainName && inStore.RegistrationType != e.DiscoveredDevice.RegistrationType)
                {
                    if ("_dante-safe._udp.".Equals(e.DiscoveredDevice.RegistrationType, StringComparison.OrdinalIgnoreCase) || 
                        "_dante-safe._udp.".Equals(inStore.RegistrationType, StringComparison.OrdinalIgnoreCase))
                    {
                        LogInfo("[{0}] Reconfirm device in failsafe or recovered in domain {1} {2} {3}", inStore.DeviceSpecific, inStore.DeviceName, inStore.DomainName, UploadHelpers.MACAddressUInt64ToString(inStore.MACaddress));
                        m_deviceDiscovery.ReconfirmService(inStore.DeviceName, inStore.RegistrationType, inStore.DomainName);
                    }
                }

                // The stored physical device is replaced after the domain comparison above.
                // Swapping these would compare the new device with itself.
                lock (m_deviceAdministrationPhysicalDeviceUpdateLocker)
                {
                    m_deviceAdministration.SetPhysicalDevice(e.DiscoveredDevice);
                }
            }

            DeviceInformationReceived?.Invoke(sender, e);
        }

        /// <summary>
        /// Update device administration and pass logical device discovery to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnLogicalDeviceDiscovered(object sender, LogicalDeviceDiscoveryEventArgs e)
        {
            LogInfo("Logical device {0}: s/n:[{1}] model:{2} name:{3}",
                e.Added ? "added" : "removed",
                e.DiscoveredDevice.SerialNumber,
                e.DiscoveredDevice.LeadingModelId,
                e.DiscoveredDevice.ModelName);

            if (e.Added)
            {
                // The device is looked up in the administration, not taken from the event. If it
                // is already gone, nothing is added to the status tracking.
                LogicalDevice device = m_deviceAdministration.GetLogicalDevice(e.DiscoveredDevice.LogicalDeviceId);
                if (null != device)
                {
                    m_deviceStatus.AddLogicalDevice(device);
                }
            }
            else
            {
                m_deviceStatus.RemoveLogicalDevice(e.DiscoveredDevice.LogicalDeviceId);
            }

            LogicalDeviceDiscovered?.Invoke(sender, e);
        }

        /// <summary>
        /// Pass component upload progression of upload to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnComponentUploadProgress(object sender, GUIComponentProgressEventArgs e)
        {
            ComponentUploadProgress?.Invoke(sender, e);
        }

        /// <summary>
        /// Pass component upload status of an upload to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnComponentUploadStatus(object sender, GUIComponentStatusEventArgs e)
        {
            ComponentUploadStatus?.Invoke(sender, e);
        }

        /// <summary>
        /// Pass logical device upload progression to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnLogicalDeviceUploadProgress(object sender, GUILogicalDeviceProgressEventArgs e)
        {
            LogicalDeviceUploadProgress?.Invoke(sender, e);
        }

        /// <summary>
        /// Pass logical device upload status to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnLogicalDeviceUploadStatus(object sender, GUILogicalDeviceStatusEventArgs e)
        {
            LogicalDeviceUploadStatus?.Invoke(sender, e);
        }

        /// <summary>
        ///  Pass logical device connection status to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnLogicalDeviceConnectionStatus(object sender, GUILogicalDeviceConnectionStatusEventArgs e)
        {
            LogicalDeviceConnectionStatus?.Invoke(sender, e);
        }

        /// <summary>
        /// Update device status about component upload result from controller, and redirect to subscriber
        /// little bit of complication is due to additional mapping physical device to logical device
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnControllerComponentUploadStatus(object sender, GUIUploadEventArgs e)
        {
            // Controller events carry only the physical id. Components are tracked per logical
            // device, so without a mapping the update is dropped with a warning.
            ulong logicalDeviceId = m_deviceAdministration.GetLogicalDeviceIdByPhysicalId(e.PhysicalDeviceId);
            if (0 != logicalDeviceId)
            {
                // The component is converted through UInt16 to reach the OmneoComponent type.
                m_deviceStatus.SetComponentStatus(logicalDeviceId, e.PhysicalDeviceId, (OmneoComponent)(UInt16)(e.Component), e.Status);
            }
            else
            {
                LogWarning("Failed to find logical device for physical device {0}", e.PhysicalDeviceId);
            }
        }

        /// <summary>
        /// Update device status about component upload progress from controller, and redirect to subscriber
        /// little bit of complication is due to additional mapping physical device to logical device
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnControllerComponentUploadProgress(object sender, GUIProgressEventArgs e)
        {
            ulong logicalDeviceId = m_deviceAdministration.GetLogicalDeviceIdByPhysicalId(e.PhysicalDeviceId);
            if (0 != logicalDeviceId)
            {
                m_deviceStatus.SetComponentProgress(logicalDeviceId, e.PhysicalDeviceId, (OmneoComponent)(UInt16)(e.Component), e.Progress);
            }
            else
            {
                LogWarning("Failed to find logical device for physical device {0}", e.PhysicalDeviceId);
            }
        }

        /// <summary>
        /// Handle a physical device upload finished event
        /// Asks for info from the uploaded device to update the device database
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnPhysicalDeviceUploadFinished(object sender, PhysicalDeviceIdEventArgs e)
        {
            PhysicalDevice theDevice = null;
            if (null != m_deviceAdministration)
            {
                theDevice = m_deviceAdministration.GetPhysicalDevice(e.PhysicalDeviceId);
            }

            if (null != theDevice)
            {
                // request updated device info to sync device administration
                m_deviceInformation.RequestDeviceInfo(theDevice.DeviceSpecific, theDevice.DeviceName, theDevice.Hostname, theDevice.IPAddress, theDevice.Port, theDevice.RegistrationType, theDevice.DomainName, m_userSettings.UseSecureConnection, m_userSettings.SelectedIdentity, theDevice.ModelId, theDevice.SerialNumber);
            }
        }

        /// <summary>
        /// Pass upload in progress event to subscriber.
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnUploadInProgress(object sender, BooleanEventArgs e)
        {
            UploadInProgress?.Invoke(sender, e);
        }

        /// <summary>
        /// Log to file and pass log message event to subscriber
        /// </summary>
        /// <param name="sender">Event sender.</param>
        /// <param name="e">Event arguments.</param>
        private void OnLogMessage(object sender, LogMessageEventArgs e)
        {
            // Messages before Initialize, or when no new log file was requested, go only to
            // subscribers.
            if (null != m_fileLogger)
            {
                m_fileLogger.AddLogMessage(e.Message);
            }

            LogMessage?.Invoke(sender, e);
        }
        #endregion Internal event handlers


        #region Internal event handlers
        /// <summary>
        /// failsafe detection thread run method
        /// </summary>
        private void FailsafeDetection()
        {
            // get some time randomly selected between two edges to detect whether other devices are acting as FAILSAFE
            Random random = new Random();
            // Random.Next excludes its upper bound, so the wait is between 10000 and 29999 ms.
            // Each controller draws its own wait, which spreads out when they start offering the
            // fail-safe service.
            double randomWaitTime = random.Next(FAIL_SAFE_MINUMUM_WAIT_TIME, FAIL_SAFE_MAXIMUM_WAIT_TIME);
            DateTime stopWatch = DateTime.MinValue;

            // set tie breaker
            UInt64 tieBreaker = 0;

            m_bFailsafeDetectionRunning = true;
            Ocp1Service registeredService = null;
            Ocp1ServiceBrowser serviceBrowser = null;
            while (m_bFailsafeDetectionRunning)
            {
                switch (m_failsafeBrowseState)
                {
                    case FailsafeBrowserState.InitialBrowse:
                        {
                            // when initially browsing we stop acting as fail-safe if we did so
                            if (m_bFailsafeInitialized)
                            {
                                if (null != m_failsafeUpdater)
                                {
                                    m_failsafeUpdater.Shutdown();
                                }

                                m_bFailsafeInitialized = false;
                            }

                            // just discard the registration service if we have one already
                            if (null != registeredService)
                            {
                                registeredService.Dispose();
                                registeredService = null;
                            }

                            // The browser is created once and kept across state changes. It is
                            // released only when the thread ends.
                            if (null == serviceBrowser)
                            {
                                serviceBrowser = Ocp1HostInterface.Instance.RetrieveServiceBrowser();
                                if (null != serviceBrowser)
                                {
                                    serviceBrowser.ServiceBrowseReply += OnFailsafeServiceBrowseReply;
                                    serviceBrowser.Browse((uint)m_userSettings.NetworkInterfaceIndex, FAIL_SAFE_REGISTRATION_TYPE, FAIL_SAFE_REGISTRATION_DOMAIN, true);
                                }
                            }

                            // DateTime.MinValue marks the watch as unset. The first pass only
                            // starts timing, and the check runs on later passes.
                            if (DateTime.MinValue == stopWatch)
                            {
                                // initalize watch
                                stopWatch = DateTime.Now;
                            }
                            else
                            {
                                lock (m_failsafeLocker)
                                {

                                    // Any other controller already offering fail-safe sends us to
                                    // StandBy. If nobody shows up before the random wait expires,
                                    // we start offering the service ourselves.
                                    if (m_failsafeFoundServices.Count > 0)
                                    {
                                        // check if there are real fail-safe devices, not ourselves
                                        bool reallyThere = false;
                                        foreach (KeyValuePair<string, Ocp1Service> pair in m_failsafeFoundServices)
                                        {
                                            // Found services are keyed by service name, and we
                                            // register under our machine name. Our own
                                            // registration comes back in the browse and must not
                                            // count as another fail-safe controller.
                                            if (pair.Key != Environment.MachineName)
                                            {
                                                reallyThere = true;
                                                break;
                                            }
                                        }

                                        if (reallyThere)
                                        {
                                            m_failsafeBrowseState = FailsafeBrowserState.StandBy;
                                            stopWatch = DateTime.MinValue;
                                        }
                                    }
                                    else if (stopWatch.AddMilliseconds(randomWaitTime) < DateTime.Now)
                                    {
                                        LogInfo("Start offering fail-safe service");
                                        m_failsafeBrowseState = FailsafeBrowserState.Register;
                                        stopWatch = DateTime.MinValue;
                                    }
                                }
                            }

                            break;
                        }
                    case FailsafeBrowserState.Register:
                        {
                            bool moveOn = true;

                            // The updater is initialized and the service registered only once per
                            // InitialBrowse cycle. If the updater fails to initialize, the whole
                            // detection loop stops.
                            if (!m_bFailsafeInitialized)
                            {
                                // m_failsafeUpdater is used without a null check. That is valid
                                // because the detection thread is started only when an updater was
                                // given.
                                if (m_failsafeUpdater.Initialize(m_userSettings.NetworkInterfaceIndex, m_failsafeDirs, false))
                                {
                                    m_bFailsafeInitialized = true;

                                    if (null == registeredService)
                                    {
                                        List<string> txt = new List<string>();
                                        txt.Add("version=1");

                                        // a number that allows to break a possible tie between multiple controllers:
                                        // the number of available images in the upper bits, the MAC address of the first interface below
                                        if (0 == tieBreaker)
                                        {
                                            // Counts *.img files in every fail-safe directory and
                                            // its subdirectories. A directory that cannot be read
                                            // or has too long a path adds nothing rather than
                                            // failing.
                                            int imageCount = 0;
                                            foreach (string path in m_failsafeDirs)
                                            {
                                                try
                                                {
                                                    imageCount += Directory.GetFiles(path, "*.img", SearchOption.AllDirectories).Length;
                                                }
                                                catch (DirectoryNotFoundException)
                                                {

                                                }
                                                catch (UnauthorizedAccessException)
                                                {

                                                }
                                                catch (PathTooLongException)
                                                {

                                                }
                                            }

                                            // With no images found, the tie breaker stays 0 and
                                            // the MAC is not read. The registration still
                                            // advertises "tie=0".
                                            if (imageCount > 0)
                                            {
                                                try
                                                {
                                                    PhysicalAddress macAddress = NetworkInterface.GetAllNetworkInterfaces()[0].GetPhysicalAddress();
                                                    // Padding the 12 hex digits of the MAC with four
                                                    // zeros gives a 16-digit hex string that fits a
                                                    // UInt64 exactly. If parsing fails, tieBreaker stays
                                                    // 0 and no image count is added.
                                                    if (UInt64.TryParse(String.Format(CultureInfo.InvariantCulture, "0000{0}", macAddress.ToString()), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out tieBreaker))
                                                    {
                                                        // The tie breaker is the 48-bit MAC address in the
                                                        // low bits and the image count shifted into the top
                                                        // 16 bits. For example, MAC 001B2C3D4E5F with 3
                                                        // images parses as 0x0000001B2C3D4E5F and becomes
                                                        // 0x0003001B2C3D4E5F. A count above 65535 loses its
                                                        // high bits in the shift.
                                                        tieBreaker = tieBreaker | (((UInt64)(imageCount)) << 48);
                                                    }
                                                }
                                                catch (ArithmeticException)
                                                {

                                                }
                                                catch (UnauthorizedAccessException)
                                                {

                                                }
                                                catch (PathTooLongException)
                                                {

                                                }
                                            }
                                        }

                                        // Formatted as plain hex without a prefix, so the peer
                                        // parses it with AllowHexSpecifier, as done in ProbeOther.
                                        txt.Add(String.Format(CultureInfo.InvariantCulture, "tie={0:X}", tieBreaker));

                                        registeredService = Ocp1HostInterface.Instance.RetrieveRegistrationService();
                                        if (null != registeredService)
                                        {
                                            registeredService.Register((uint)m_userSettings.NetworkInterfaceIndex, Environment.MachineName, FAIL_SAFE_REGISTRATION_TYPE, 69, txt, FAIL_SAFE_REGISTRATION_DOMAIN);
                                        }
                                    }
                                }
                                else
                                {
                                    // this should never happen in fail-safe mode
                                    m_bFailsafeDetectionRunning = false;
                                }
                            }

                            if (moveOn)
                            {
                                // After registering, we compare with other controllers in
                                // ProbeOther on every 100 ms pass.
                                m_failsafeBrowseState = FailsafeBrowserState.ProbeOther;
                            }

                            break;
                        }
                    ////on finding other offered services, compare tie breakers
                    case FailsafeBrowserState.ProbeOther:
                        {
                            lock (m_failsafeLocker)
                            {
                                bool registerAgain = false;
                                foreach (KeyValuePair<string, Ocp1Service> pair in m_failsafeFoundServices)
                                {
                                    // Only services under another name trigger the tie breaker
                                    // comparison.
                                    if (!pair.Key.Equals(Environment.MachineName))
                                    {
                                        registerAgain = true;
                                    }
                                }

                                if (registerAgain)
                                {
                                    bool clash = true;
                                    bool other = false;
                                    UInt64 theirTieBreaker = 0;
                                    foreach (KeyValuePair<string, Ocp1Service> pair in m_failsafeFoundServices)
                                    {
                                        if (!pair.Key.Equals(Environment.MachineName))
                                        {
                                            other = true;

                                            foreach (string rec in pair.Value.TxtRecord)
                                            {
                                                if (rec.StartsWith("tie=", StringComparison.OrdinalIgnoreCase))
                                                {
                                                    // The parse result is written over on each "tie="
                                                    // record. The log below shows the last value parsed,
                                                    // which is not always the one that decided.
                                                    theirTieBreaker = 0;
                                                    if (UInt64.TryParse(rec.Split(new char[] { '=' })[1], NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out theirTieBreaker))
                                                    {
                                                        // We yield only when another controller advertises a
                                                        // strictly greater tie breaker. An equal tie or a
                                                        // lower one leaves clash true, and we keep offering
                                                        // the service.
                                                        if (theirTieBreaker > tieBreaker)
                                                        {
                                                            clash = false;
                                                            break;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // other is true whenever registerAgain is. On a lost tie we go
                                    // back to InitialBrowse, which shuts the updater down and
                                    // disposes our registration.
                                    if (other)
                                    {
                                        if (!clash)
                                        {
                                            LogInfo("Detected fail-safe clash, stop offering our service (my tie {0}, other tie {1}.", tieBreaker, theirTieBreaker);
                                            m_failsafeBrowseState = FailsafeBrowserState.InitialBrowse;
                                        }
                                        else
                                        {
                                            LogInfo("Detected fail-safe clash, we will keep offering our service (my tie {0}, other tie {1}.", tieBreaker, theirTieBreaker);
                                        }
                                    }
                                }
                            }

                            break;
                        }
                    case FailsafeBrowserState.StandBy:
                        {
                            lock (m_failsafeLocker)
                            {
                                // The watch is started on entering StandBy. It times the periodic
                                // reconfirm of the services we saw.
                                if (DateTime.MinValue == stopWatch)
                                {
                                    // initalize watch
                                    stopWatch = DateTime.Now;
                                }

                                bool registerAgain = false;
                                foreach (KeyValuePair<string, Ocp1Service> pair in m_failsafeFoundServices)
                                {
                                    if (!pair.Key.Equals(Environment.MachineName))
                                    {
                                        registerAgain = true;
                                    }
                                }

                                // back to seek other fail-safe
                                if (!registerAgain)
                                {
                                    m_failsafeBrowseState = FailsafeBrowserState.InitialBrowse;
                                    stopWatch = DateTime.Now;
                                }

                                // Every 120 s in StandBy, the other controllers' services are
                                // reconfirmed so that stale DNS-SD records are removed and show up
                                // as a removal.
                                if ((stopWatch.AddMilliseconds(FAIL_SAFE_RECONFIRM_TIME)) < (DateTime.Now))
                                {
                                    // reconfirm
                                    foreach (KeyValuePair<string, Ocp1Service> pair in m_failsafeFoundServices)
                                    {
                                        if (!pair.Key.Equals(Environment.MachineName))
                                        {
                                            // serviceBrowser is not null here. StandBy is reached
                                            // only from InitialBrowse after services were found
                                            // through this browser.
                                            if (!serviceBrowser.ReconfirmService(pair.Key))
                                            {
                                                LogInfo("Failed to reconfirm service {0}", pair.Key);
                                            }
                                        }
                                    }

                                    stopWatch = DateTime.Now;
                                }
                            }

                            break;
                        }
                }

                if (m_bFailsafeDetectionRunning)
                {
                    // A 100 ms poll interval for the state machine. The sleep is skipped when
                    // stopping, so Teardown's 2500 ms join is not delayed.
                    Thread.Sleep(100);
                }
            }

            // get our resources back
            if (null != serviceBrowser)
            {
                // empty our knowledge
                lock (m_failsafeLocker)
                {
                    // Services were kept with KeepsServiceReference, so this thread owns them and
                    // must dispose them. Clearing the map under the lock keeps the browse reply
                    // handler from touching disposed objects.
                    foreach (Ocp1Service service in m_failsafeFoundServices.Values)
                    {
                        service.Dispose();
                    }

                    m_failsafeFoundServices.Clear();
                }

                // The handler is unsubscribed before Terminate and Dispose, so no reply arrives on
                // a released browser.
                serviceBrowser.ServiceBrowseReply -= OnFailsafeServiceBrowseReply;
                serviceBrowser.Terminate(false);
                serviceBrowser.Dispose();
                serviceBrowser = null;
            }

            if (null != registeredService)
            {
                registeredService.Dispose();
                registeredService = null;
            }

            // Resets the state so that a new detection thread starts by browsing.
            m_failsafeBrowseState = FailsafeBrowserState.InitialBrowse;
        }

        /// <summary>
        /// handle fail-safe service browse reply
        /// </summary>
        private void OnFailsafeServiceBrowseReply(object sender, ServiceBrowseReplyEventArgs e)
        {
            // The same lock as the state machine, so the browse callbacks and the detection thread
            // see a consistent map.
            lock (m_failsafeLocker)
            {
                if (e.ServiceAdded)
                {
                    // we keep the service reference ourselves
                    e.KeepsServiceReference = true;
                    // A duplicate add for a name already known is ignored, and the first service
                    // object is kept.
                    if (!m_failsafeFoundServices.ContainsKey(e.Service.Name))
                    {
                        m_failsafeFoundServices.Add(e.Service.Name, e.Service);
                        LogTrace("Device {0}:{1} offers service {2} on interface {3}", e.Service.FullName, e.Service.Port, e.Service.RegistrationType, e.Service.InterfaceIndex);
                    }
                }
                else if (m_failsafeFoundServices.ContainsKey(e.Service.Name))
                {
                    // The removed entry is taken out of the map and disposed here.
                    Ocp1Service removedService = m_failsafeFoundServices[e.Service.Name];
                    m_failsafeFoundServices.Remove(e.Service.Name);
                    LogTrace("Device {0}:{1} doesn't offer service {2} anymore on interface {3}", e.Service.FullName, e.Service.Port, e.Service.RegistrationType, e.Service.InterfaceIndex);
                    removedService.Dispose();
                }
            }
        }

        /// <summary>
        /// Run continuously dequeueing scheduled uploads, building the image data per device and handing it to the upload controller
        /// </summary>
        private void UploadScheduler()
        {
            m_bUploadSchedulerRunning = true;

            while (m_bUploadSchedulerRunning)
            {
                if (!m_scheduledFirmwareQueue.Closed)
                {
                    FirmwareUploadScheduleItem item = null;
                    try
                    {
                        // Blocks until an item is queued. Closing the queue from Teardown ends the
                        // wait, and the exception is treated as the signal to stop.
                        item = m_scheduledFirmwareQueue.Dequeue();
                    }
                    catch (System.InvalidOperationException)
                    {
                        // the queue is closed
                        m_bUploadSchedulerRunning = false;
                    }

                    if (null != item)
                    {
                        FirmwareImageFile firmwareImageFile = null;
                        try
                        {
                            firmwareImageFile = FirmwareImageFile.Load(item.SelectedFirmware);
                            if (null != firmwareImageFile)
                            {
                                List<Collection<FirmwareImageData>> schedules = new List<Collection<FirmwareImageData>>();
                                Dictionary<UInt32, ReadOnlyCollection<OcaVersion>> versions = new Dictionary<UInt32, ReadOnlyCollection<OcaVersion>>();
                                int bootloaderUploadOrder = 0;
                                // Finds the first component uploaded in bootloader state: the
                                // bootloader component's position, else the runtime's, else 0.
                                if (firmwareImageFile.Header.UploadOrder.Contains(OmneoComponent.BootloaderFw))
                                {
                                    bootloaderUploadOrder = firmwareImageFile.Header.UploadOrder.IndexOf(OmneoComponent.BootloaderFw);
                                }
                                else if (firmwareImageFile.Header.UploadOrder.Contains(OmneoComponent.RuntimeFw))
                                {
                                    bootloaderUploadOrder = firmwareImageFile.Header.UploadOrder.IndexOf(OmneoComponent.RuntimeFw);
                                }

                                foreach (ulong logicalDeviceId in item.LogicalDeviceIds)
                                {
                                    // do not allow parallel uploading to a logical device
                                    if (!m_deviceStatus.IsLogicalDeviceBusyUploading(logicalDeviceId))
                                    {
                                        lock (m_deviceAdministrationPhysicalDeviceUpdateLocker)
                                        {
                                            LogicalDevice theLogicalDevice = m_deviceAdministration.GetLogicalDevice(logicalDeviceId);
                                            if (null != theLogicalDevice)
                                            {
                                                Collection<FirmwareImageData> theschedules = new Collection<FirmwareImageData>();

                                                bool inBootloader = false;

                                                foreach (ulong physicalId in theLogicalDevice.PhysicalDevices.Keys)
                                                {
                                                    PhysicalDevice thePhysicalDevice = theLogicalDevice.PhysicalDevices[physicalId];

                                                    if (null != thePhysicalDevice)
                                                    {
                                                        // the versions come from the device, cache them per model
                                                        if (!versions.ContainsKey(thePhysicalDevice.ModelId))
                                                        {
                                                            versions.Add(thePhysicalDevice.ModelId, thePhysicalDevice.Versions);
                                                        }

                                                        // The first physical device in bootloader marks the
                                                        // whole logical device as in bootloader. The scan
                                                        // stops there.
                                                        if (thePhysicalDevice.IsInBootloader)
                                                        {
                                                            inBootloader = true;

                                                            if (0 == firmwareImageFile.Header.UploadOrder.Count)
                                                            {
                                                                // Images with an empty upload order get bootloader
                                                                // position 1. Only runtime and bootloader
                                                                // components, given order 1 below, are then
                                                                // uploaded.
                                                                bootloaderUploadOrder = 1;
                                                            }

                                                            // the earliest component is actually first and should be enough
                                                            break;
                                                        }
                                                    }
                                                }

                                                foreach (ulong physicalId in theLogicalDevice.PhysicalDevices.Keys)
                                                {
                                                    PhysicalDevice thePhysicalDevice = theLogicalDevice.PhysicalDevices[physicalId];

                                                    if (null != thePhysicalDevice)
                                                    {
                                                        // if we pack multiple boards behind a single interface, they may not be equal and both do not need each firmware
                                                        for (int i = 0; i < firmwareImageFile.Header.NumberOfImages; i++)
                                                        {
                                                            // ignore unsupported component types
                                                            if (m_firmwareUploadController.SupportedComponents.Contains(firmwareImageFile[i].Header.Component))
                                                            {
                                                                if (firmwareImageFile[i].Header.ModelId == thePhysicalDevice.ModelId)
                                                                {
                                                                    // A component missing from the upload order gets
                                                                    // order 0. In bootloader state it is skipped unless
                                                                    // the bootloader position is also 0.
                                                                    int uploadOrder = 0;
                                                                    if (firmwareImageFile.Header.UploadOrder.Contains(firmwareImageFile[i].Header.Component))
                                                                    {
                                                                        uploadOrder = firmwareImageFile.Header.UploadOrder.IndexOf(firmwareImageFile[i].Header.Component);
                                                                    }
                                                                    else if (inBootloader && 0 == firmwareImageFile.Header.UploadOrder.Count)
                                                                    {
                                                                        // with old big images, no component order is given at all
                                                                        if (firmwareImageFile[i].Header.Component == OmneoComponent.RuntimeFw || firmwareImageFile[i].Header.Component == OmneoComponent.BootloaderFw)
                                                                        {
                                                                            uploadOrder = 1;
                                                                        }
                                                                    }

                                                                    // if in bootloader, only the components from the bootloader on are uploaded
                                                                    if (!inBootloader || uploadOrder >= bootloaderUploadOrder)
                                                                    {
                                                                        FirmwareImageData imageData = new FirmwareImageData(physicalId, false, thePhysicalDevice.Hostname, thePhysicalDevice.Port, firmwareImageFile[i].Header.Component, firmwareImageFile[i].GetData(),
                                                                            (int)(firmwareImageFile[i].Header.Crc), firmwareImageFile.Header, firmwareImageFile[i].Header);
                                                                        LogInfo("[{0}] Added firmware image data for host {1}:{2} component {3} order {4}", thePhysicalDevice.DeviceSpecific, thePhysicalDevice.Hostname, thePhysicalDevice.Port, firmwareImageFile[i].Header.Component, uploadOrder);
                                                                        theschedules.Add(imageData);
                                                                    }
                                                                    else
                                                                    {
                                                                        LogInfo("[{0}] Skipping component {1} for host {2}:{3} because the device is in bootloader", thePhysicalDevice.DeviceSpecific, firmwareImageFile[i].Header.Component, thePhysicalDevice.Hostname, thePhysicalDevice.Port);
                                                                    }
                                                                }
                                                            }
                                                            else // components without upload plugin cancel the upload of this device
                                                            {
                                                                if (firmwareImageFile[i].Header.Component != OmneoComponent.NoCapFw)
                                                                {
                                                                    LogError("[{0}] No upload plugin found for component {1}", thePhysicalDevice.DeviceSpecific, firmwareImageFile[i].Header.Component);
                                                                    // Clears everything collected so far for this
                                                                    // logical device. The break leaves only the image
                                                                    // loop of the current physical device. NoCapFw
                                                                    // images are ignored silently.
                                                                    theschedules.Clear();
                                                                    break;
                                                                }
                                                            }
                                                        }
                                                    }
                                                    else
                                                    {
                                                        LogError("Could not schedule upload, physical device not found {0}", UploadHelpers.MACAddressUInt64ToString(physicalId));
                                                    }
                                                }

                                                // Only non-empty schedules are kept, so schedule[0]
                                                // below always exists.
                                                if (theschedules.Count > 0)
                                                {
                                                    LogInfo("About to upload {0} components to device [{1}]", theschedules.Count, theLogicalDevice.SerialNumber);
                                                    schedules.Add(theschedules);
                                                }
                                                else
                                                {
                                                    LogInfo("Not uploading to device [{0}] since no components exist", theLogicalDevice.SerialNumber);
                                                }
                                            }
                                            else
                                            {
                                                LogError("Could not schedule upload, logical device {0} not found", logicalDeviceId);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        LogError("Could not schedule upload, logical device {0} already uploading", logicalDeviceId);
                                    }
                                }

                                foreach (Collection<FirmwareImageData> schedule in schedules)
                                {
                                    // OCA devices are told to start their update process first
                                    List<PhysicalDevice> updateSentDevices = new List<PhysicalDevice>();
                                    foreach (FirmwareImageData data in schedule)
                                    {
                                        PhysicalDevice tempDevice = m_deviceAdministration.GetPhysicalDevice(data.PhysicalDeviceId);
                                        if (null != tempDevice)
                                        {
                                            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(tempDevice.RegistrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(tempDevice.RegistrationType, StringComparison.OrdinalIgnoreCase))
                                            {
                                                if (!updateSentDevices.Contains(tempDevice))
                                                {
                                                    updateSentDevices.Add(tempDevice);
                                                }
                                            }
                                        }
                                    }

                                    foreach (PhysicalDevice tempDevice in updateSentDevices)
                                    {
                                        if (!m_deviceInformation.SendOcaUpdateProcess(true, tempDevice.DeviceSpecific, tempDevice.Hostname, tempDevice.Port, tempDevice.RegistrationType, tempDevice.DomainName, m_userSettings.UseSecureConnection, m_userSettings.SelectedIdentity))
                                        {
                                            LogWarning("[{0}] StartUpdateProcess failed for OCA device {1}:{2}", tempDevice.DeviceSpecific, tempDevice.Hostname, tempDevice.Port);
                                        }
                                    }

                                    // One controller schedule per logical device. It uses the
                                    // upload order from the image header and the version cache
                                    // built for the whole item.
                                    if (!m_firmwareUploadController.ScheduleUpload(m_userSettings.UseSecureConnection, schedule, firmwareImageFile.Header.UploadOrder, new ReadOnlyDictionary<uint, ReadOnlyCollection<OcaVersion>>(versions)))
                                    {
                                        LogError("Could not schedule upload for {0}", UploadHelpers.MACAddressUInt64ToString(schedule[0].PhysicalDeviceId));
                                    }
                                }

                                firmwareImageFile.Dispose();
                                firmwareImageFile = null;
                            }
                            else
                            {
                                LogError("Invalid capfw file detected {0}", item.SelectedFirmware);
                            }
                        }
#pragma warning disable CA1031 //broad exception catching is safe here, as it can never break smaller or go to an undefined state
                        catch (Exception exception)
#pragma warning restore CA1031
                        {
                            LogError("Exception in scheduling upload {0} {1} {2}", exception.Message, exception.Source, exception.StackTrace);
                        }
                        finally
                        {
                            if (null != firmwareImageFile)
                            {
                                firmwareImageFile.Dispose();
                            }
                        }
                    }
                }
                else
                {
                    // A closed queue also ends the loop, even when no Dequeue was pending.
                    m_bUploadSchedulerRunning = false;
                }
            }
        }
        #endregion Internal event handlers

        #region Class members

        // domain used by Failsafe module
        private static string FAIL_SAFE_REGISTRATION_DOMAIN = Ocp1Network.LocalRegistrationDomain;

        /// <summary>
        /// the prefix for the OCA log files
        /// </summary>
        private const string OCA_LOG_PREFIX = "FirmwareUploadLog";

        /// <summary> 
        /// Directory for the OCA log files
        /// </summary>
        private string m_logLocation = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolderOption.DoNotVerify) + "\\Ixdalin\\OMNEO\\" + OCA_LOG_PREFIX + "\\";

        /// <summary>entropy shared with the upload client (placeholder, replace with the deployment value)</summary>
        static readonly byte[] ENTROPY = {
            0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x00
        };

        /// <summary>oca objects required for the uploader</summary>
        private OcfHostInterfaceWindowsFactory m_ocfFactory;
        private Ocp1HostInterfaceWindowsFactory m_ocp1Factory;
        private OmneoHostInterfaceWindowsFactory m_omneoFactory;

        /// <summary>the device administration, checking for updates</summary>
        private DeviceAdministration m_deviceAdministration;

        /// <summary>the application settings</summary>
        private IFirmwareUploadToolSettings m_userSettings;

        /// <summary>the firmware upload controller</summary>
        private IFirmwareUploadController m_firmwareUploadController;

        /// <summary>the fail-safe upload manager</summary>
        private IFailsafeUpdater m_failsafeUpdater;

        /// <summary>fail-safe detector bool</summary>
        private bool m_bFailsafeInitialized;

        /// <summary>fail_safe browser state</summary>
        private FailsafeBrowserState m_failsafeBrowseState;

        /// <summary>fail-safe locker</summary>
        private object m_failsafeLocker = new object();

        /// <summary>the upload scheduler thread flag bool</summary>
        private bool m_bUploadSchedulerRunning;

        /// <summary>the upload scheduler thread</summary>
        private Thread m_uploadSchedulerThread;

        /// <summary>the failsafe detection thread flag bool</summary>
        private bool m_bFailsafeDetectionRunning;

        /// <summary>the failsafe detection thread</summary>
        private Thread m_failsafeDetectionThread;

        /// <summary>the scheduled upload queue, including the to be uploaded files</summary>
        private BlockingQueue<FirmwareUploadScheduleItem> m_scheduledFirmwareQueue;

        /// <summary>the logical device overview to maintain progress updates on</summary>
        private DeviceStatus m_deviceStatus;

        /// <summary>the device discovery service, that finds all updateable devices (including those in bootloader state)</summary>
        private DeviceDiscovery m_deviceDiscovery;

        /// <summary>Pool to run device discover handling.</summary>
        private ManagedThreadPool m_deviceDiscoveredPool;

        /// <summary>the device information instance, that retrieves device information of discovered devices</summary>
        private DeviceInformation m_deviceInformation;

        /// <summary>our network</summary>
        private OmneoOcp1Network m_network;

        /// <summary>the OCA director that constructs the objects</summary>
        private OcaDirector m_director;

        /// <summary>the domain name suffix provided by the wrapper</summary>
        private string m_dnsSuffix;

        /// <summary>our array of failsafe directories</summary>
        private ICollection<string> m_failsafeDirs;
                
        /// <summary>the file logging</summary>
        private FileLogger m_fileLogger;

        /// <summary>tracking thread against multi-thread access</summary>
        private object m_deviceAdministrationPhysicalDeviceUpdateLocker = new object();

        /// <summary>the found fail-safe services, whose references we keep ourselves</summary>
        private Dictionary<string, Ocp1Service> m_failsafeFoundServices = new Dictionary<string, Ocp1Service>();
        #endregion Class members
    }
}
