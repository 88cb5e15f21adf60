using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using DalrenexComponent = Ixdalin.Omneo.DataTypes.OmneoComponent;
using DalrenexServiceBrowser = Ixdalin.Omneo.HostInterface.Interfaces.OmneoServiceBrowser;
using DalrenexHostInterface = Ixdalin.Omneo.HostInterface.Interfaces.OmneoHostInterface;
using DalrenexModel = Ixdalin.Omneo.DataTypes.OmneoModel;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies.Managers;
using Oca.Ocf;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;

namespace Ixdalin.Dalrenex.FirmwareUploadTool.Upload.HostProcessor
{
    /// <summary>
    /// Class which uploads host processor images.
    /// </summary>
    public class HostProcessorUploader : BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        #region Fields

        /// <summary>
        /// Name of the object, given to the constructor of <see cref="ObjectDisposedException"/>.
        /// </summary>
        private const string OBJECT_NAME = "HostProcessorUploader";

        /// <summary>
        /// The initial connection time out.
        /// </summary>
        private const int INITIAL_CONNECT_TIME_OUT = 120000;

        /// <summary>
        /// The disconnection time out.
        /// </summary>
        private const int DISCONNECT_TIME_OUT = 30000;

        /// <summary>
        /// The initial reconnection time out.
        /// </summary>
        private const int RECONNECT_TIME_OUT = 60000;

        /// <summary>
        /// The initial reset finished time out.
        /// </summary>
        private const int RESET_TIME_OUT = 120000;

        /// <summary>
        /// The initial reset finished time out.
        /// </summary>
        private const int RESET_TIME_OUT_ARNI = 300000;

        /// <summary>
        /// The add data time out.
        /// </summary>
        private const int ADD_DATA_TIME_OUT = 30000;

        /// <summary>
        /// The maximum number if bytes per packet.
        /// </summary>
        private const uint MAX_NUMBER_OF_BYTES_PER_PACKET = 0x0400;

        /// <summary>
        /// The portion of the progress range consumed by the data transmit phase.
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 80;

        /// <summary>
        /// Upload states which are executed one by one.
        /// </summary>
        private enum UploadState
        {
            Idle,                   ///< Initial state at the start of the 'upload'
            CheckParameters,        ///< Second state for checking if firmware image data is available for uploading.
            Connecting,             ///< Tries to connect to the device to upload.
            Starting,               ///< Starts the uploading steps.
            WaitingForDisconnect,   ///< Waits for the device disconnecting.
            WaitingForReconnect,    ///< Waits for the device to reconnect after the starting steps
            SendingData,            ///< Sends the image data to the device or module.
            VerifyingData,          ///< Verifies if the data sent is correct.
            Resetting,              ///< Resets the device after the data was sent.
            WaitingForResetFinished,///< Waits for reset to be finished and reconnects.
            Finished,               ///< The uploading process was finished whether it was successfully or not.
        }

        /// <summary>
        /// The use ip v6.
        /// </summary>
        private bool m_useIpV6;

        /// <summary>
        /// The host or ip address.
        /// </summary>
        private string m_hostOrIpAddress;

        /// <summary>
        /// The port.
        /// </summary>
        private int m_port;

        /// <summary>
        /// The local ip address.
        /// </summary>
        private IPAddress m_localIPAddress;

        /// <summary>
        /// The secure.
        /// </summary>
        private bool m_secure;

        /// <summary>
        /// The data.
        /// </summary>
        private byte[] m_data;

        /// <summary>
        /// The crc.
        /// </summary>
        private uint m_crc;

        /// <summary>
        /// Current executing state.
        /// </summary>
        private UploadState m_uploadState = UploadState.Idle;

        /// <summary>
        /// The OCP session Id.
        /// </summary>
        private SessionID m_ocpSessionID;

        /// <summary>
        /// The OCA session Id.
        /// </summary>
        private OcaSessionID m_ocaSessionID;

        /// <summary>
        /// Proxy object to communicate with the device via the device manager interface
        /// </summary>
        private OcpDeviceManagerProxy m_ocpDeviceManagerProxy;

        /// <summary>
        /// Proxy object to communicate with the device via the firmware manager interface
        /// </summary>
        private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy;

        /// <summary>
        /// Proxy object to communicate with the device via the device manager interface
        /// </summary>
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;

        /// <summary>
        /// Proxy object to communicate with the device via the firmware manager interface
        /// </summary>
        private OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy;

        /// <summary>
        /// The packet number.
        /// </summary>
        private uint m_packetNumber;

        /// <summary>
        /// The bytes to send.
        /// </summary>
        private uint m_bytesToSend;

        /// <summary>
        /// The bytes sent.
        /// </summary>
        private int m_bytesSent;

        /// <summary>
        /// Handle of the command
        /// </summary>
        private uint m_commandHandle;
        /// <summary>
        /// <see langword="true"/> if the upload action could not be completed successfully, <see langword="false"/> otherwise
        /// </summary>
        private bool m_bFailed;
        /// <summary>
        /// The service registration type that we should be in contact with.
        /// </summary>
        private string m_registrationType;
        /// <summary>
        /// The domain name that we should be in contact with.
        /// </summary>
        private string m_domainName;
        /// <summary>
        /// A list of received response handles from the device relevant for the update of this component.
        /// </summary>
        private List<uint> m_receivedResponses = new List<uint>();

        /// <summary>
        /// The wait to reconfirm sent variable.
        /// </summary>
        private int m_waitForReconfirmSent;
        /// <summary>
        /// Start time of the initial connect action
        /// </summary>
        private DateTime m_startInitialConnectTime = DateTime.MinValue;
        /// <summary>
        /// Start time of the disconnect action
        /// </summary>
        private DateTime m_startDisconnectTime = DateTime.MinValue;
        /// <summary>
        /// Start time of the re-connect action
        /// </summary>
        private DateTime m_startReconnectTime = DateTime.MinValue;
        /// <summary>
        /// Start time of the reset action
        /// </summary>
        private DateTime m_startResetTime = DateTime.MinValue;
        /// <summary>
        /// Start time of the command action
        /// </summary>
        private DateTime m_startCommandTime = DateTime.MinValue;
        /// <summary>
        /// The firmware upload manager.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;
        /// <summary>
        /// The bootloader retry count.
        /// </summary>
        private int m_bootloaderRetryCount = 0;
        /// <summary>
        /// The maximum number of bootloader retries allowed
        /// </summary>
        private const int MAX_BOOTLOADER_RETRY = 5;
        /// <summary>
        /// The maximum number of waits because of reconfirm.
        /// </summary>
        private const int MAX_WAIT_FOR_RECONNECT_RETRY = 3;
        /// <summary>
        /// The arni detected flag.
        /// </summary>
        private bool m_bArniDetected = false;

        #endregion
        #region Events

        /// <summary>
        /// Status of the upload process
        /// </summary>
        public event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// Upload progress
        /// </summary>
        public event EventHandler<ProgressEventArgs> UploadProgress;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the component for which the image can be uploaded by this IFirmwareImageUploader.
        /// </summary>
        public OcpComponent ComponentType
        {
            get
            {
                if (!Disposed)
                {
                    return OcpComponent.HostProcessor;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Gets the maximum number of concurrent uploads.
        /// </summary>
        public int MaximumConcurrentUploads
        {
            get
            {
                if (!Disposed)
                {
                    // No limit is placed on parallel uploads of this component.
                    return int.MaxValue;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether to use ipv6.
        /// </summary>
        public bool UseIpV6
        {
            get
            {
                if (!Disposed)
                {
                    return m_useIpV6;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
            set
            {
                if (!Disposed)
                {
                    m_useIpV6 = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// Gets or sets the host or ip address.
        /// </summary>
        public string HostOrIpAddress
        {
            get
            {
                if (!Disposed)
                {
                    return m_hostOrIpAddress;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
            set
            {
                if (!Disposed)
                {
                    m_hostOrIpAddress = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// Gets or sets the port.
        /// </summary>
        public int Port
        {
            get
            {
                if (!Disposed)
                {
                    return m_port;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
            set
            {
                if (!Disposed)
                {
                    m_port = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// Gets or sets the local ip address.
        /// </summary>
        public IPAddress LocalIPAddress
        {
            get
            {
                if (!Disposed)
                {
                    return m_localIPAddress;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
            set
            {
                if (!Disposed)
                {
                    m_localIPAddress = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether secure.
        /// </summary>
        public bool Secure
        {
            get
            {
                if (!Disposed)
                {
                    return m_secure;
                }
                throw new ObjectDisposedException(OBJECT_NAME);
            }
            set
            {
                if (!Disposed)
                {
                    m_secure = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Initializes a <see cref="HostProcessorUploader"/> instance.
        /// </summary>
		public HostProcessorUploader() : base()
		{
		}
		#endregion

		#region Public and internal methods
		/// <summary>
		  /// Sets the data to be transported to the device.
		  /// </summary>
		  /// <param name="data">A byte array with data.</param>
		  /// <param name="crc">The crc of the image data.</param>
		public void SetData(byte[] data, int crc)
        {
            if (!Disposed)
            {
                m_data = data;
                // The signed CRC is reinterpreted as unsigned, so its bits are kept. For example,
                // -1 becomes 0xFFFFFFFF.
                m_crc = (uint)crc;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Execute an step in the upload process. 
        /// </summary>
        /// <returns><see langword="true"/> when there are steps to execute, <see langword="false"/> otherwise.</returns>
        public bool ExecuteUploadStep()
        {
            if (!Disposed)
            {
                bool bResult = true;

                // Each call runs one state and returns. Timeouts are measured against DateTime.Now
                // between calls, so the caller must keep calling until false.
                switch (m_uploadState)
                {
                    case UploadState.Idle:
                        // Subscriptions are made once per upload on the first step and removed in
                        // Finished. Every failure path must end in Finished, or the handlers
                        // remain attached to the controller singletons.
                        OcpCommandHandlerController.Instance.ConnectionLost += OnOcpConnectionLost;
                        OcaCommandHandlerController.Instance.ConnectionLost += OnOcaConnectionLost;
                        m_waitForReconfirmSent = 0;
                        if (null != m_firmwareUploadManager)
                        {
                            // The registration type decides between the OCP and OCA branches in
                            // every later state. If the manager is null, it stays null and Connect
                            // fails with an unknown type.
                            m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
                            m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);

                            // since we gather data when we start the upload we might not have all information we need
                            m_firmwareUploadManager.DeviceDiscovered += OnDeviceDiscovered;
                        }
                        m_bootloaderRetryCount = 0;
                        m_uploadState = UploadState.CheckParameters;
                        break;
                    case UploadState.CheckParameters:
                        CheckParameters();
                        break;
                    case UploadState.Connecting:
                        Connect();
                        break;
                    case UploadState.Starting:
                        Start();
                        break;
                    case UploadState.WaitingForDisconnect:
                        WaitForDisconnect();
                        break;
                    case UploadState.WaitingForReconnect:
                        WaitForReconnect();
                        break;
                    case UploadState.SendingData:
                        SendData();
                        break;
                    case UploadState.VerifyingData:
                        VerifyData();
                        break;
                    case UploadState.Resetting:
                        Reset();
                        break;
                    case UploadState.WaitingForResetFinished:
                        WaitForResetFinished();
                        break;
                    case UploadState.Finished:
                        OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
                        OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;
                        if (null != m_firmwareUploadManager)
                        {
                            m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;
                        }
                        // Returning false tells the caller to stop stepping this uploader.
                        Finish();
                        bResult = false;
                        break;
                }
                return bResult;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Sets the firmware upload manager.<see cref="IFirmwareUploadManager"/>. This is used to obtain certain information available to the firmware upload manager with less effort then newly discovering.
        /// </summary>
        /// <param name="firmwareUploadManager">To contact the OCP controller level Service browsers.</param>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }
        #endregion

        #region Protected and private methods
        /// <summary>
        /// Disposes the object.
        /// This method is called by the public Dispose() method.
        /// </summary>
        /// <param name="disposing">Indicates whether this method is called from Dispose() or from the finalizer.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    if (disposing)
                    {
                        if (m_ocpDeviceManagerProxy != null)
                        {
                            m_ocpDeviceManagerProxy.Dispose();
                        }
                        if (m_ocpFirmwareManagerProxy != null)
                        {
                            m_ocpFirmwareManagerProxy.Dispose();
                        }
                        if (m_ocaDeviceManagerProxy != null)
                        {
                            m_ocaDeviceManagerProxy.Dispose();
                        }
                        if (m_ocaFirmwareManagerProxy != null)
                        {
                            m_ocaFirmwareManagerProxy.Dispose();
                        }
                    }

                    // The fields are nulled even on the finalizer path, where the proxies
                    // themselves are not disposed.
                    m_ocpDeviceManagerProxy = null;
                    m_ocpFirmwareManagerProxy = null;
                    m_ocaDeviceManagerProxy = null;
                    m_ocaFirmwareManagerProxy = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Check if we have data available to upload.
        /// </summary>
        private void CheckParameters()
        {
            bool bContinue = true;
            // A null or empty image fails before any connection is made, and no Started status is
            // raised.
            if (m_data == null || m_data.Length == 0)
            {
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port, (DalrenexComponent)(ushort)ComponentType);
                bContinue = false;
            }
            if (bContinue)
            {
                NotifyUploadStatus(FirmwareUploadStatus.Started);
                m_uploadState = UploadState.Connecting;
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Connect to the device.
        /// </summary>
        private void Connect()
        {
            // The 120 s limit covers all connect attempts together. m_startInitialConnectTime is
            // never reset, so a failed attempt retries on the next step until the limit.
            if (DateTime.MinValue == m_startInitialConnectTime)
            {
                m_startInitialConnectTime = DateTime.Now;
            }
            TimeSpan delta = DateTime.Now - m_startInitialConnectTime;
            if (delta.TotalMilliseconds <= INITIAL_CONNECT_TIME_OUT)
            {
                OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}", (Secure) ? " secure" : "n insecure", HostOrIpAddress, Port);
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }
                    // A session left from an earlier attempt is closed first, so at most one OCP
                    // session is open for this uploader.
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);

                    if (SessionID.INVALID != m_ocpSessionID) //if connected
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3})", HostOrIpAddress, Port, Secure, m_ocpSessionID);
                        m_uploadState = UploadState.Starting;
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                         FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // Any earlier OCA session id is dropped without being disconnected.
                    m_ocaSessionID = OcaSessionID.Invalid;
                    DalrenexServiceBrowser serviceBrowser = null;
                    string pskIdentity = DalrenexHostInterface.DefaultPskIdentity;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as DalrenexServiceBrowser;
                        pskIdentity = m_firmwareUploadManager.PskIdentity;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }
                    OcaConnectParameters connectionParameters = new Oca.Ocp1.Ocp1ConnectParameters(new OcaString(HostOrIpAddress), (OcaUint16)(ushort)Port, 0, serviceBrowser, new OcaString(HostOrIpAddress), (OcaBoolean)Secure, new OcaString(pskIdentity));
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectionParameters);

                    if (OcaSessionID.Invalid != m_ocaSessionID) //if connected
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3})", HostOrIpAddress, Port, Secure, m_ocaSessionID);
                        m_uploadState = UploadState.Starting;
                    }
                    else
                    {
                        // A failed OCA connect may mean the device moved port. Taking the port
                        // from discovery lets the next step use it.
                        if (null != m_firmwareUploadManager)
                        {
                            ushort portNew = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            if (portNew != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, portNew);
                                Port = portNew;
                            }
                        }
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Unknown registration type {0} during Connect on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Could not connect to upload {0} on {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Start the upload alone or as part of a multi upload request. This is done in the first steps of the 'upload' process.
        /// </summary>
        private void Start()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                SessionID ocpSessionID = m_ocpSessionID;
                if (SessionID.INVALID != ocpSessionID)
                {
                    m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(ocpSessionID);
                    m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(ocpSessionID);
                    OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}, secure {3}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port, Secure);
                    OcpStatus beginResult = m_ocpFirmwareManagerProxy.BeginHostProcessorImageUpdate();
                    // These statuses are taken to mean that the device accepted the request or is
                    // already switching modes and will drop the link. A timeout counts only if the
                    // session is already gone. Any other status makes the code check whether the
                    // device is already in update mode, so it can send data straight away.
                    if ((beginResult == OcpStatus.Ok) ||
                        (beginResult == OcpStatus.Unsupported) ||
                        (beginResult == OcpStatus.WrongDeviceMode) ||
                        ((beginResult == OcpStatus.ResponseTimedOut) && !OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID)))
                    {
                        // The proxies are released now because the connection is expected to drop.
                        // Later states create new ones for the new session.
                        m_ocpDeviceManagerProxy.Dispose();
                        m_ocpDeviceManagerProxy = null;
                        m_ocpFirmwareManagerProxy.Dispose();
                        m_ocpFirmwareManagerProxy = null;
                        m_uploadState = UploadState.WaitingForDisconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogInfo("Getting device state of {0}:{1} because BeginHostProcessorImageUpdate returned {2}", HostOrIpAddress, Port, beginResult);
                        OcpDeviceState deviceState;
                        OcpStatus result = m_ocpDeviceManagerProxy.GetState(out deviceState);
                        // The device is already ready for an update and none is running, so the
                        // data is sent on the current session without waiting for a disconnect.
                        if (result == OcpStatus.Ok && deviceState.HasFlag(OcpDeviceState.UpdatePreRequisites) && !deviceState.HasFlag(OcpDeviceState.UpdateInProgress))
                        {
                            m_uploadState = UploadState.SendingData;
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3} and state {4}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port, result, deviceState);
                        }
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                    OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. No connection available", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                }
            }
            else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                     FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcaSessionID ocaSessionID = m_ocaSessionID;
                if (OcaSessionID.Invalid != ocaSessionID)
                {
                    m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(ocaSessionID);
                    m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(ocaSessionID);
                    OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                    OcaModelGUID deviceModelGUID;
                    // The model GUID only selects the longer reset timeout. A failed query leaves
                    // the detected flag false.
                    OcaStatus resultModel = m_ocaDeviceManagerProxy.GetModelGUID(out deviceModelGUID);
                    if (resultModel == OcaStatus.OK)
                    {
                        m_bArniDetected = deviceModelGUID.Equals(DalrenexModel.CreateIxdalinModelGUID(DalrenexModel.ArniDeviceCentosG2ModelId)) ||
                            deviceModelGUID.Equals(DalrenexModel.CreateIxdalinModelGUID(DalrenexModel.ArniDeviceCentosG1ModelId));
                    }
                    // The component enum value is reused as the OCA component number through a
                    // ushort-to-int cast.
                    OcaStatus beginResult = m_ocaFirmwareManagerProxy.BeginActiveImageUpdate((OcaComponent)(int)(ushort)ComponentType);
                    if ((beginResult == OcaStatus.OK) ||
                        (beginResult == OcaStatus.Unsupported) ||
                        (beginResult == OcaStatus.DEVICE_WRONG_MODE))
                    {
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;
                        m_ocaFirmwareManagerProxy.Dispose();
                        m_ocaFirmwareManagerProxy = null;
                        m_uploadState = UploadState.WaitingForDisconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogInfo("Getting device state of {0}:{1}. Start request return code {3}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port, beginResult);
                        OcaDeviceState deviceState;
                        OcaStatus result = m_ocaDeviceManagerProxy.GetState(out deviceState);
                        if (result == OcaStatus.OK && deviceState.HasFlag(OcaDeviceState.UpdatePrerequisites) && !deviceState.HasFlag(OcaDeviceState.UpdateInProgress))
                        {
                            m_uploadState = UploadState.SendingData;
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3} and state {4}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port, result, deviceState);
                        }
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                    OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. No connection available", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unknown registration type {0} during Start on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Wait for the device to disconnect.
        /// </summary>
        private void WaitForDisconnect()
        {
            if (DateTime.MinValue == m_startDisconnectTime)
            {
                m_startDisconnectTime = DateTime.Now;
            }
            // The wait ends when both sessions are gone or after 30 s. Any session still open
            // after the timeout is closed here, so the reconnect always starts fresh.
            if ((DateTime.Now - m_startDisconnectTime).TotalMilliseconds > DISCONNECT_TIME_OUT ||
                (SessionID.INVALID == m_ocpSessionID &&
                OcaSessionID.Invalid == m_ocaSessionID))
            {
                m_uploadState = UploadState.WaitingForReconnect;

                if (SessionID.INVALID != m_ocpSessionID ||
                    OcaSessionID.Invalid != m_ocaSessionID)
                {
                    OcfHostInterface.LogInfo("Device on {0}:{1} not disconnected after {2} seconds.", HostOrIpAddress, Port, DISCONNECT_TIME_OUT / 1000);
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }

                    if (OcaSessionID.Invalid != m_ocaSessionID)
                    {
                        OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                        m_ocaSessionID = OcaSessionID.Invalid;
                    }
                }
            }
        }

        /// <summary>
        /// Wait for the device to reconnect.
        /// </summary>
        private void WaitForReconnect()
        {
            // The reconnect timer is reset to MinValue by each SendData retry, so each attempt
            // gets a fresh 60 s.
            if (DateTime.MinValue == m_startReconnectTime)
            {
                m_startReconnectTime = DateTime.Now;
            }
            if ((DateTime.Now - m_startReconnectTime).TotalMilliseconds <= RECONNECT_TIME_OUT)
            {
                // Reconnecting succeeds only once discovery reports an OCP type. Right after the
                // begin-update command the device is still under an OCA type, so that branch just
                // sleeps and polls.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
                    SessionID sessionID = m_ocpSessionID;
                    if (SessionID.INVALID != sessionID) // if connected
                    {
                        OcfHostInterface.LogInfo("Reconnected to {0}:{1} (session = {2})", HostOrIpAddress, Port, sessionID);
                        // Only the firmware proxy is recreated. The device manager proxy is not
                        // needed for sending and verifying data.
                        if (null != m_ocpFirmwareManagerProxy)
                        {
                            m_ocpFirmwareManagerProxy.Dispose();
                        }
                        m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(sessionID);
                        m_uploadState = UploadState.SendingData;
                    }
                    else
                    {
                        OcfHostInterface.LogInfo("Reconnect failed for {0}:{1}", HostOrIpAddress, Port);
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Wait for the registration type to change to bootloader (current {0}) during WaitForReconnect on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                    // Blocks the caller's thread for half a second per step, to throttle polling
                    // while discovery updates the type.
                    Thread.Sleep(500);
                    return;
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Unexpected registration type {0} during WaitForReconnect on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                    return;
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Resetting;
                OcfHostInterface.LogError("Could not reconnect to upload {0} on {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                return;
            }
        }

        /// <summary>
        /// Send data to the device.
        /// </summary>
        private void SendData()
        {
            // Only the OCP protocols can transfer data. For OCA devices, WaitForReconnect keeps
            // waiting until discovery reports an OCP type, and only then does SendData run.
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // The session was cleared, usually by OnOcpConnectionLost. The whole image is
                // resent from packet 1 after a reconnect, at most MAX_BOOTLOADER_RETRY times (5),
                // shared across all retry paths.
                if (SessionID.INVALID == m_ocpSessionID)
                {
                    OcfHostInterface.LogError("Connection lost during SendData packet {0} for {1} to {2}:{3}", m_packetNumber, (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                    if (m_bootloaderRetryCount < MAX_BOOTLOADER_RETRY)
                    {
                        OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                        m_bootloaderRetryCount++;
                        m_packetNumber = 0; // reset as we need to start sending all the things again
                        m_bytesSent = 0;
                        m_startReconnectTime = DateTime.MinValue;
                        // assume the command was received
                        m_uploadState = UploadState.WaitingForReconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                        m_bFailed = true;
                        m_uploadState = UploadState.Resetting;
                    }
                }
                else if (!m_bFailed && DateTime.MinValue == m_startCommandTime)
                {
                    // Subscribing before the Begin call makes sure a fast response is not missed.
                    // Each exit path below unsubscribes once.
                    OcpCommandHandlerController.Instance.ResponseReceived += OnResponseReceived;
                    m_startCommandTime = DateTime.Now;
                    // Packet size is the remainder capped at 0x400 bytes. For example, a 2500-byte
                    // image goes as 1024, 1024 and 452 bytes in packets 1 to 3. Packet numbers
                    // start at 1 because the counter is incremented before the send.
                    m_bytesToSend = (uint)(m_data.Length - m_bytesSent);
                    if (MAX_NUMBER_OF_BYTES_PER_PACKET < m_bytesToSend)
                    {
                        m_bytesToSend = MAX_NUMBER_OF_BYTES_PER_PACKET;
                    }
                    byte[] packetData = new byte[m_bytesToSend];
                    Array.Copy(m_data, m_bytesSent, packetData, 0, m_bytesToSend);
                    m_packetNumber++;
                    // A failed Begin drops the session and restarts the whole transfer after a
                    // reconnect, rather than resending only this packet.
                    if (!m_ocpFirmwareManagerProxy.BeginAddHostProcessorImageData(m_packetNumber, packetData, out m_commandHandle))
                    {
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        m_startCommandTime = DateTime.MinValue;

                        if (m_bootloaderRetryCount < MAX_BOOTLOADER_RETRY)
                        {
                            OcfHostInterface.LogWarning("SendData: Sending packet {0} to {1}:{2} failed, retry count {3}", m_packetNumber, HostOrIpAddress, Port, m_bootloaderRetryCount);
                            OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                            m_ocpSessionID = SessionID.INVALID;
                            m_bootloaderRetryCount++;
                            m_packetNumber = 0; // reset as we need to start sending all the things again
                            m_bytesSent = 0;
                            m_startReconnectTime = DateTime.MinValue;
                            // assume the command was received
                            m_uploadState = UploadState.WaitingForReconnect;

                        }
                        else
                        {
                            OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                        }
                    }
                }
                // This runs in the same step as the send, and then on each later step, until the
                // response arrives, the session drops or 30 s pass. It is skipped when a retry was
                // flagged in this same step.
                if (false == m_bFailed && UploadState.SendingData == m_uploadState)
                {
                    DateTime now = DateTime.Now;
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) &&
                        (now - m_startCommandTime).TotalMilliseconds <= ADD_DATA_TIME_OUT)
                    {
                        // Monitor.Exit is called on each branch instead of a lock block, so that
                        // the proxy's End call runs without holding the list lock. Any new branch
                        // must exit exactly once. Clearing the list also discards stray handles
                        // from other sessions or earlier packets.
                        Monitor.Enter(m_receivedResponses);
                        if (m_receivedResponses.Contains(m_commandHandle))
                        {
                            m_receivedResponses.Clear();
                            Monitor.Exit(m_receivedResponses);
                            OcpStatus result = m_ocpFirmwareManagerProxy.EndAddHostProcessorImageData(m_commandHandle);
                            if (result == OcpStatus.Ok)
                            {
                                // m_bytesSent only advances after the device acknowledges the
                                // packet. The next step builds the following packet from this
                                // offset.
                                m_bytesSent += (int)m_bytesToSend;
                                // The transfer fills 0 to 80% of the progress range. For example,
                                // 512 of 1024 bytes reports 40.
                                NotifyUploadProgress(ProgressCalculator.CalculateProgress(0, DATA_TRANSPORT_PROGRESS_PART, m_bytesSent, m_data.Length));

                                // The exact equality relies on every packet being capped at the
                                // remaining length, so m_bytesSent can never step past the image
                                // length.
                                if (m_bytesSent == m_data.Length)
                                {
                                    m_uploadState = UploadState.VerifyingData;
                                }
                            }
                            else
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Resetting;
                                OcfHostInterface.LogError("Could not send packet {0} for {1} to {2}:{3}. Result = {4}", m_packetNumber, (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port, result);
                            }
                            OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                            m_startCommandTime = DateTime.MinValue;
                        }
                        else
                        {
                            Monitor.Exit(m_receivedResponses);
                        }
                    }
                    else
                    {
                        if (!OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                        {
                            OcfHostInterface.LogWarning("Failed to send packet {0} for {1} to {2}:{3}, session invalid", m_packetNumber, (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Timed out sending packet {0} for {1} to {2}:{3}, session invalid", m_packetNumber, (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                        }
                        // remind that we might have to start over again because the device got lost connection during the uploading process
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;

                        // A timeout or a lost session drops the connection and the transfer starts
                        // over from byte 0. A partial image is never resumed.
                        if (!OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID))
                        {
                            OcfHostInterface.LogInfo("Unable to disconnect from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        }
                        m_ocpSessionID = SessionID.INVALID;
                        m_startCommandTime = DateTime.MinValue;

                        // This uses the same retry budget as the other two retry paths, so five
                        // failures of any kind end the upload.
                        if (m_bootloaderRetryCount < MAX_BOOTLOADER_RETRY)
                        {
                            OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for device {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                            m_bootloaderRetryCount++;
                            m_packetNumber = 0; // reset as we need to start sending all the things again
                            m_bytesSent = 0;
                            m_startReconnectTime = DateTime.MinValue;
                            // assume the command was received
                            m_uploadState = UploadState.WaitingForReconnect;

                        }
                        else
                        {
                            OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                        }
                    }
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unexpected registration type {0} during SendData on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Verify data.
        /// </summary>
        private void VerifyData()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                if (DateTime.MinValue == m_startCommandTime)
                {
                    OcpCommandHandlerController.Instance.ResponseReceived += OnResponseReceived;
                    m_startCommandTime = DateTime.Now;
                    OcfHostInterface.LogInfo("Verifying {0} image on {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                    // The CRC given to SetData is sent as-is. The device checks the assembled
                    // image against it.
                    if (!m_ocpFirmwareManagerProxy.BeginVerifyHostProcessorImage(m_crc, out m_commandHandle))
                    {
                        m_bFailed = true;
                        OcfHostInterface.LogError("Begin verification of {0} on {1}:{2} failed.", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        m_startCommandTime = DateTime.MinValue;
                        m_uploadState = UploadState.Resetting;
                    }
                }
                if (false == m_bFailed)
                {
                    DateTime now = DateTime.Now;
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                    {
                        // Verification shares ADD_DATA_TIME_OUT, 30 s, with the data packets.
                        if ((now - m_startCommandTime).TotalMilliseconds <= ADD_DATA_TIME_OUT)
                        {
                            Monitor.Enter(m_receivedResponses);
                            if (m_receivedResponses.Contains(m_commandHandle))
                            {
                                m_receivedResponses.Clear();
                                Monitor.Exit(m_receivedResponses);
                                OcpStatus result = m_ocpFirmwareManagerProxy.EndVerifyHostProcessorImage(m_commandHandle);
                                if (result != OcpStatus.Ok)
                                {
                                    OcfHostInterface.LogError("Verification of {0} on {1}:{2} failed. Result = {3}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port, result);
                                    m_bFailed = true;
                                }
                                else
                                {
                                    OcfHostInterface.LogInfo("Verified {0} on {1}:{2}.", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                                }
                                m_uploadState = UploadState.Resetting;
                                OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                                m_startCommandTime = DateTime.MinValue;
                            }
                            else
                            {
                                Monitor.Exit(m_receivedResponses);
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogError("Timeout verification of {0} on {1}:{2} failed.", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                            m_uploadState = UploadState.Resetting;
                            OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                            m_startCommandTime = DateTime.MinValue;
                            m_bFailed = true;
                        }
                    }
                    else
                    {
                        OcfHostInterface.LogError("Timeout verification of {0} on {1}:{2} failed.", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                        m_uploadState = UploadState.Resetting;
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        m_startCommandTime = DateTime.MinValue;
                        m_bFailed = true;
                    }
                }
            }
            else
            {
                // SendData is OCP-only, so reaching here with another type means discovery changed
                // the type mid-verify. If a verify command was never started, the upload fails. If
                // it was started, the device is assumed to have accepted the data, and the code
                // goes straight to waiting for the reset.
                if (DateTime.MinValue == m_startCommandTime)
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                }
                else
                {
                    // assume we will be fine the few cases where we already sent the data to the device and we timed out before verifying the data
                    m_uploadState = UploadState.WaitingForResetFinished;
                }
                m_startCommandTime = DateTime.MinValue;
                OcfHostInterface.LogWarning("Unexpected registration type {0} during VerifyData on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Reset the device.
        /// </summary>
        private void Reset()
        {
            // Reset is reached on success and on failure alike. It tears down whatever proxies and
            // session exist, so each check guards against parts that were never created.
            if (null != m_ocpFirmwareManagerProxy)
            {
                OcfHostInterface.LogInfo("Resetting device on {0}:{1}", HostOrIpAddress, Port);
                // The result is ignored on purpose. The device may drop the link while resetting,
                // and the reset is also used on failure paths where the proxy may be half broken.
                m_ocpFirmwareManagerProxy.EndHostProcessorImageUpdate(); // this may fail due to connection loss do not handle the error here
            }
            if (null != m_ocpFirmwareManagerProxy)
            {
                m_ocpFirmwareManagerProxy.Dispose();
                m_ocpFirmwareManagerProxy = null;
            }
            if (null != m_ocpDeviceManagerProxy)
            {
                m_ocpDeviceManagerProxy.Dispose();
                m_ocpDeviceManagerProxy = null;
            }
            // The session must be closed before the wait, because WaitForResetFinished always
            // opens a new connection after the reset.
            if (SessionID.INVALID != m_ocpSessionID)
            {
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }
            if (null != m_ocaFirmwareManagerProxy)
            {
                m_ocaFirmwareManagerProxy.Dispose();
                m_ocaFirmwareManagerProxy = null;
            }
            if (null != m_ocaDeviceManagerProxy)
            {
                m_ocaDeviceManagerProxy.Dispose();
                m_ocaDeviceManagerProxy = null;
            }
            if (OcaSessionID.Invalid != m_ocaSessionID)
            {
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // Only the OCP path reaches this state normally. An OCA type seen here means
                // discovery changed it, and that ends the upload as failed.
                m_uploadState = UploadState.WaitingForResetFinished;
                // basically we bank on the fact that the device will be reset and come back in our target mode
                if ((null != m_firmwareUploadManager) && (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT == m_registrationType))
                {
                    m_firmwareUploadManager.ReconfirmService(HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT, m_domainName);
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unknown registration type {0} during Reset on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Wait for reset to be finished.
        /// </summary>
        private void WaitForResetFinished()
        {
            if (DateTime.MinValue == m_startResetTime)
            {
                m_startResetTime = DateTime.Now;
            }
            DateTime now = DateTime.Now;
            double deltaT = (now - m_startResetTime).TotalMilliseconds;
            // Devices detected as the G1 or G2 model in Start get RESET_TIME_OUT_ARNI, 300 s,
            // instead of 120 s. Detection only happens on the OCA path, so OCP-only devices always
            // use 120 s.
            if ((!m_bArniDetected && (deltaT <= RESET_TIME_OUT)) ||
                (m_bArniDetected && (deltaT <= RESET_TIME_OUT_ARNI)))
            {
                // Progress continues from 80% after the transfer. It moves asymptotically toward
                // 80 + 20 = 100 over the reset timeout, either 120 s or 300 s for the detected
                // model. For example, the bar still moves without ever reaching 100 before Finish
                // reports it.
                NotifyUploadProgress(ProgressCalculator.CalculateAsymptoticProgress(DATA_TRANSPORT_PROGRESS_PART, (DATA_TRANSPORT_PROGRESS_PART / 4), deltaT, m_bArniDetected ? RESET_TIME_OUT_ARNI : RESET_TIME_OUT));
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}", (Secure ? "secure" : "insecure"), HostOrIpAddress, Port);
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
                    SessionID sessionID = m_ocpSessionID;
                    if (SessionID.INVALID != sessionID) // if connected
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})", HostOrIpAddress, Port, sessionID);
                        m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(sessionID);
                        OcpDeviceState deviceState;
                        OcpStatus result = m_ocpDeviceManagerProxy.GetState(out deviceState);
                        // The device counts as restarted only when it reports power-up or
                        // software-update initialisation in progress. The session is closed either
                        // way, below, so each step opens a fresh connection.
                        if (result == OcpStatus.Ok && (deviceState.HasFlag(OcpDeviceState.InitPowerUpInProgress) || deviceState.HasFlag(OcpDeviceState.InitSoftwareUpdate)))
                        {
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                        }
                        else
                        {
                            // A WrongDeviceMode answer is not a failure. The state stays
                            // WaitingForResetFinished and the next step reconnects, until the
                            // device reports one of the start-up states or the timeout runs out.
                            if (OcpStatus.WrongDeviceMode != result)
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, result, deviceState);
                            }
                        }
                        // The proxy and session are closed on every connected pass, so the next
                        // step reconnects from scratch.
                        m_ocpDeviceManagerProxy.Dispose();
                        m_ocpDeviceManagerProxy = null;
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                     }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                         FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}", (Secure ? "secure" : "insecure"), HostOrIpAddress, Port);
                    DalrenexServiceBrowser serviceBrowser = null;
                    string pskIdentity = DalrenexHostInterface.DefaultPskIdentity;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as DalrenexServiceBrowser;
                        pskIdentity = m_firmwareUploadManager.PskIdentity;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }
                    OcaConnectParameters connectionParameters = new Oca.Ocp1.Ocp1ConnectParameters(new OcaString(HostOrIpAddress), (OcaUint16)(ushort)Port, 0, serviceBrowser, new OcaString(HostOrIpAddress), (OcaBoolean)m_secure, new OcaString(pskIdentity));
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectionParameters);

                    OcaSessionID sessionID = m_ocaSessionID;
                    if (OcaSessionID.Invalid != sessionID) // if connected
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})", HostOrIpAddress, Port, sessionID);
                        m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(sessionID);
                        OcaDeviceState deviceState;
                        OcaStatus result = m_ocaDeviceManagerProxy.GetState(out deviceState);
                        if (result == OcaStatus.OK && (deviceState.HasFlag(OcaDeviceState.Operational) || deviceState.HasFlag(OcaDeviceState.Init1) || deviceState.HasFlag(OcaDeviceState.Init2)))
                        {
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                        }
                        else
                        {
                            // DEVICE_WRONG_MODE keeps the wait going, as on the OCP path. Any
                            // other non-OK status or state fails the upload at once.
                            if (OcaStatus.DEVICE_WRONG_MODE != result)
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, result, deviceState);
                            }
                        }
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;
                        OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                        OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                        m_ocaSessionID = OcaSessionID.Invalid;
                     }
                    else
                    {
                        // The OCA connect failed. The device may have come back on a different
                        // port, so the port known to discovery is adopted before the next attempt.
                        if (null != m_firmwareUploadManager)
                        {
                            ushort portNew = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            if (portNew != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, portNew);
                                Port = portNew;
                            }
                        }
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // after some time without receiving a confirm for the service we try to reconfirm the service. The reason to do it this way is that for every reconfirm the device announces
                    // itself and re-announcing too much can cause announcements to get lost. However it can happen that the reset cycle triggered above has terminated before the device 
                    // announced himself again. We wait a couple seconds because a reconfirm could have been in flight, send the reconfirm and try it multiple times since we do not
                    // know when the device will accept the reconfirm.
                    if ((now - m_startResetTime).TotalMilliseconds > 2000)
                    {
                        // Up to MAX_WAIT_FOR_RECONNECT_RETRY + 1 reconfirms are sent, because the
                        // check is <=. With the value 3 that is four attempts. Each attempt
                        // happens only after a discovery event has set m_registrationType back to
                        // the update type.
                        if (m_waitForReconfirmSent <= MAX_WAIT_FOR_RECONNECT_RETRY)
                        {
                            OcfHostInterface.LogInfo("Reconfirm {0} {1} during WaitForResetFinished", HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT);
                            // Clearing the registration type parks the state machine. Neither this
                            // branch nor the non-empty branch below matches an empty string, so
                            // each step only re-checks the timeout until OnDeviceDiscovered
                            // supplies the type the device now announces.
                            m_registrationType = string.Empty;
                            m_waitForReconfirmSent++;
                            if ((null != m_firmwareUploadManager))
                            {
                                m_firmwareUploadManager.ReconfirmService(HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT, m_domainName);
                            }
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly.", HostOrIpAddress, Port);
                        }
                    }
                }
                else if (!string.IsNullOrEmpty(m_registrationType))
                {
                    // The device came back announcing this service type instead of the normal or
                    // update one. That is treated as a failed start, not as an unknown type.
                    if ("_dante-safe._udp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Device on {0}:{1} did not start correctly.", HostOrIpAddress, Port);
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Unknown registration type {0} during WaitForResetFinished on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                    }
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Could not reconnect after upload {0} during WaitForResetFinished on {1}:{2}", (DalrenexComponent)(ushort)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Finish the 'upload action' and notify the user that it was stopped or finished.
        /// </summary>
        private void Finish()
        {
            if (m_bFailed)
            {
                // Progress reaches 100 only on success. A failed upload leaves the last reported
                // value in place.
                NotifyUploadStatus(FirmwareUploadStatus.Failed);
            }
            else
            {
                NotifyUploadStatus(FirmwareUploadStatus.Finished);
                NotifyUploadProgress(100);
            }
        }

        /// <summary>
        /// Notify the upload status.
        /// </summary>
        /// <param name="status">The upload status.</param>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            // UploadStatus is read twice. A handler removed between the check and the call would
            // cause a NullReferenceException.
            if (UploadStatus != null)
            {
                UploadStatus(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
            }
        }

        /// <summary>
        /// Notify the user about the upload progress.
        /// </summary>
        /// <param name="progress">The upload progress.</param>
        private void NotifyUploadProgress(double progress)
        {
            if (UploadProgress != null)
            {
                UploadProgress(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
            }
        }

        #region Event handler methods
        /// <summary>
        /// Called when the OCP uploader receives a response from the device. This method determines if the handle matches the handle we are waiting for 
        /// from the device relevant for the update of this component.
        /// </summary>
        /// <param name="sender">The sender can be used to only process messages from the connection which this instance of <see cref="HostProcessorUploader"/> is connected with.</param>
        /// <param name="e">The event data.</param>
        private void OnResponseReceived(object sender, ResponseReceivedEventArgs e)
        {
            // Responses for every OCP session are collected while subscribed, not just ours.
            // SendData and VerifyData look up their own handle and then clear the whole list. The
            // lock is needed because this runs on the response thread while those methods read
            // under Monitor.
            lock (m_receivedResponses)
            {
                m_receivedResponses.Add(e.Handle);
            }
        }

        /// <summary>
        /// Called when the discovery indicates a device went away or is discovered
        /// </summary>
        /// <param name="sender">The sender can be used to only process messages from the uploader which this instance of <see cref="HostProcessorUploader"/> is connected with.</param>
        /// <param name="e">The arguments containing the device name, registration type, etc.</param>
        private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            // Runs on the discovery thread, not the upload thread. It rewrites Port and
            // m_registrationType while the upload runs, and that is how the state machine picks up
            // the device's new port or mode after BeginHostProcessorImageUpdate. Only additions
            // whose host name matches HostOrIpAddress, ignoring case, are taken into account.
            // Removals are ignored.
            if (!Disposed)
            {
                if (e.Added && e.HostName.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase))
                {
                    ushort newPort = e.Port;
                    // With Secure set, an announced 9470 is replaced by 9471 before the
                    // comparison. Without this, every discovery would move a secure upload onto
                    // the announced port.
                    if ((OcpConstants.INSECURE_CONNECTION_PORT == newPort) && m_secure)
                    {
                        newPort = OcpConstants.SECURE_CONNECTION_PORT;
                    }
                    if (newPort != Port)
                    {
                        OcfHostInterface.LogInfo("Port changed for {0} ({1}) from {2} to {3}", new object[] { e.HostIpAddress, HostOrIpAddress, Port, newPort });
                        Port = newPort;
                    }
                    // detect if we are in bootloader mode afterwards
                    if (m_registrationType != e.RegistrationType)
                    {
                        OcfHostInterface.LogInfo("Registration type changed from {0} to {1} for {2} ({3}) {4}:{5}", new object[] { m_registrationType, e.RegistrationType, e.HostIpAddress, HostOrIpAddress, e.HostName, e.Port });
                        m_registrationType = e.RegistrationType;
                    }
                }
            }
        }

        /// <summary>
        /// Called when an OCA connection is lost
        /// </summary>
        /// <param name="sender">The sender can be used to only process messages from the uploader which this instance of <see cref="HostProcessorUploader"/> is connected with.</param>
        /// <param name="e">The event data pertaining to the lost connection.</param>
        private void OnOcaConnectionLost(object sender, Oca.Ocf.ConnectionLostEventArgs e)
        {
            // Runs on whatever thread raises ConnectionLost. Clearing the session id is what
            // WaitForDisconnect and the other states poll for, so this is the only way the wait
            // ends early. Otherwise it has to run into DISCONNECT_TIME_OUT.
            if (m_ocaSessionID == e.SessionID)
            {
                // the upload module will detect the lost connection and makle the approriate changes happen
                OcfHostInterface.LogInfo("OCA connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }
        }

        /// <summary>
        /// Called when an OCP connection is lost
        /// </summary>
        /// <param name="sender">The sender can be used to only process messages from the uploader which this instance of <see cref="HostProcessorUploader"/> is connected with.</param>
        /// <param name="e">The event data pertaining to the lost connection.</param>
        private void OnOcpConnectionLost(object sender, Ixdalin.CAP.OCP.ConnectionLostEventArgs e)
        {
            // Clearing m_ocpSessionID here is how SendData and WaitForDisconnect learn that the
            // device dropped the link. For example, the device disconnecting after
            // BeginHostProcessorImageUpdate ends the disconnect wait early. Events for other
            // sessions are ignored.
            if (m_ocpSessionID == e.SessionID)
            {
                // the upload module will detect the lost connection and makle the appropriate changes happen
                OcfHostInterface.LogInfo("OCP connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }
        }
        #endregion

        #endregion
    }
}
