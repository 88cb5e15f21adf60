/*
 * Runs a firmware upload to a device's network processor as a step-wise state machine: each
 * ExecuteUploadStep call runs one state and returns false only after Finished has cleaned up. The
 * registration type obtained from the firmware upload manager selects OCP or OCA, and each
 * protocol-specific method branches on it the same way. The device pulls the image itself: Start
 * registers the data with a shared TFTP server and has the locked firmware manager fetch that
 * file. Event handlers only set fields that the stepping methods poll, and Reconnect waits for the
 * device to leave its updating state, unlocks the firmware manager and awaits that response.
 */
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Dalrenex.DataTypes;
using Ixdalin.Dalrenex.FirmwareUploadTool.Upload;
using Ixdalin.Dalrenex.Helpers;
using Ixdalin.Dalrenex.Helpers.Tftp;
using Ixdalin.Dalrenex.HostInterface.Interfaces;
using Oca.HostInterface.Interfaces;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Managers;
using Oca.Occ.Proxies.Managers.Events;
using Oca.Ocf;
using Oca.Ocp1;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;


namespace Ixdalin.Dalrenex.FirmwareUploadTool.Upload.NetworkProcessor
{
    /// <summary>
    /// Defines the uploader for the network processor
    /// </summary>
    public class NetworkProcessorUploader : BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        /// <summary>
        /// Step position of the state machine in ExecuteUploadStep. A state method either leaves
        /// the value unchanged, so the same state runs again on the next step, or moves it forward.
        /// Any failure jumps straight to Finished with m_bFailed set, so Finish always runs exactly
        /// once at the end of a run.
        /// </summary>
        private enum UploadState
        {
            /// <summary>
            /// Initial value, because the field is never assigned before the first step. Handled
            /// inline in ExecuteUploadStep, which subscribes to connection-lost events and reads
            /// the registration type.
            /// </summary>
            Idle = 0,
            /// <summary>
            /// Handled by Connect, which stays here between retries and leaves after 16 failed
            /// attempts.
            /// </summary>
            Connecting = 1,
            /// <summary>
            /// Handled by Start, which registers the image with the TFTP server and asks the device
            /// to begin its update.
            /// </summary>
            Starting = 2,
            /// <summary>
            /// Handled by WaitForStateUpdating. It leaves as soon as TFTP progress for this image
            /// has been seen, or fails after WAIT_UPDATING_TIME_OUT.
            /// </summary>
            WaitingForStateUpdating = 3,
            /// <summary>
            /// Handled by WaitForAllDataSent, which waits for the TFTP finished signal raised by
            /// OnSessionFinished.
            /// </summary>
            WaitingForAllDataSent = 4,
            /// <summary>
            /// Handled by Reconnect. It has two phases, told apart by m_startCommandTime: first it
            /// waits for the device to leave Updating and sends the unlock, then it waits for the
            /// unlock response.
            /// </summary>
            Reconnecting = 5,
            /// <summary>
            /// Handled by Finish. This is the only case in which ExecuteUploadStep returns false.
            /// </summary>
            Finished = 6
        }

        #region Constants and Fields

        /// <summary>
        /// Object name for dispose exception
        /// </summary>
        private const string OBJECT_NAME = "NetworkProcessorUploader";

        /// <summary>
        /// Base for the file to be uploaded
        /// </summary>
        private const string BASE_IMAGE_FILE_NAME = "NP";

        /// <summary>
        /// Extension for file to be uploaded
        /// </summary>
        private const string IMAGE_FILE_NAME_EXTENSION = ".dnt";

        /// <summary>
        /// Part of total progress for data sending
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 80.0;

        /// <summary>
        /// Time to wait in update (before update) state before start (time in milliseconds)
        /// </summary>
        private const int WAIT_UPDATING_TIME_OUT = 120000;

        /// <summary>
        /// Default wait time until the device should be in operational state
        /// </summary>
        private const int WAIT_OPERATIONAL_TIME_OUT = 300000;

        /// <summary>
        /// Defines the interval in percentage to propagate the progress
        /// </summary>
        private const byte PROGRESS_INTERVAL_PERCENTAGE = 5;

        /// <summary>
        /// Defines the delay time in milliseconds for reconnect attempts
        /// </summary>
        private const int CONNECT_RETRY_DELAY = 10000; // 10.0 seconds

        /// <summary>
        /// Indicates whether to use IPv6 or not.
        /// </summary>
        private bool m_useIpV6;

        /// <summary>
        /// The hostname or IP address of the network processor.
        /// </summary>
        private string m_hostOrIpAddress;

        /// <summary>
        /// IP port for OCP command handling.
        /// </summary>
        private int m_port;

        /// <summary>
        /// Specifies the local IP address to use for TFTP data transfer in IPv4.
        /// </summary>
        private IPAddress m_localIPAddress;

        /// <summary>
        /// Indicates whether to use a secure connection or not.
        /// </summary>
        private bool m_secure;

        /// <summary>
        /// The data to be transferred including header.
        /// </summary>
        private byte[] m_data;

        /// <summary>
        /// Current uploader state.
        /// </summary>
        private UploadState m_uploadState;

        /// <summary>
        /// Indicates that a TFTP server is used.
        /// </summary>
        private bool m_bTftpServerInUse;

        /// <summary>
        /// OCP session id
        /// </summary>
        private SessionID m_ocpSessionID;

        /// <summary>
        /// OCA session id
        /// </summary>
        private OcaSessionID m_ocaSessionID;

        /// <summary>
        /// File name for image upload
        /// </summary>
        private string m_imageFileName;

        /// <summary>
        /// Flag for data transfer finished
        /// </summary>
        private AutoResetEvent m_dataTransferFinished = new AutoResetEvent(false);

        /// <summary>
        /// Data transfer finish state for reconnect or failed
        /// </summary>
        private TftpFinishedEventArgs.TftpFinishedState m_dataTransferFinishedState;

        /// <summary>
        /// Start wait update time for time out check.
        /// </summary>
        private DateTime m_startWaitUpdatingTime = DateTime.MinValue;

        /// <summary>
        /// Start transfer time for time out check.
        /// </summary>
        private DateTime m_startTransferTime = DateTime.MinValue;

        /// <summary>
        /// Start command time for time out check.
        /// </summary>
        private DateTime m_startCommandTime = DateTime.MinValue;

        /// <summary>
        /// OCP proxy instance.
        /// </summary>
        private OcpDeviceManagerProxy m_ocpDeviceManagerProxy;

        /// <summary>
        /// OCP proxy instance.
        /// </summary>
        private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy;

        /// <summary>
        /// OCA proxy instances
        /// </summary>
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;
        /// <summary>
        /// Created in Start for OCA devices and disposed again there once the update has begun.
        /// Reconnect re-creates it on a new session so that the firmware manager can be unlocked.
        /// </summary>
        private OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy;
        /// <summary>
        /// Only created by Reconnect on the OCA path. It registers a property-changed subscription
        /// that feeds OnOcaDeviceManagerStateChanged. Finish removes that subscription while the
        /// session is still valid, then disposes the proxy.
        /// </summary>
        private OcaSubscriptionManagerProxy m_ocaSubscriptionManagerProxy;

        /// <summary>
        /// Indicates failed state
        /// </summary>
        private bool m_bFailed;

        /// <summary>
        /// Indicates failsafe mode.
        /// </summary>
        private bool m_bFailSafe;

        /// <summary>
        /// A flag to indicate that events are received after unlock failed temporarily so we can no longer be sure about
        /// resuming session after connection lost. 
        /// See TestcaseFUT_297 for failing use case.
        /// </summary>
        private bool m_bTrustEvents;

        /// <summary>
        /// Command handle
        /// </summary>
        private uint m_ocpCommandHandle;

        /// <summary>
        /// Command handle 
        /// </summary>
        private OcaUint32 m_ocaCommandHandle;

        /// <summary>
        /// A list of the received responses
        /// </summary>
        private List<uint> m_receivedOcpResponses = new List<uint>();

        /// <summary>
        /// A list of the received responses
        /// </summary>
        private List<OcaUint32> m_receivedOcaResponses = new List<OcaUint32>();

        /// <summary>
        /// Registration type of the device
        /// </summary>
        private string m_registrationType;

        /// <summary>
        /// Domain name of the device
        /// </summary>
        private string m_domainName;

        /// <summary>
        /// Supplies the registration type, the domain name, the service browser and the PSK
        /// identity, and raises failsafe discovery events. Every use of it is null-checked. Without
        /// a manager the registration type stays null, so no connection type matches.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;
        #endregion

        /// <summary>
        /// Counts failed Connect attempts. It is reset to 0 on success, so a later run starts with
        /// a full set of retries.
        /// </summary>
        private int m_connectRetry = 0;
        /// <summary>
        /// Compared with m_connectRetry after each failed attempt. Retry counts 0 to 14 trigger one
        /// more try with a 10 s sleep; at 15 the upload fails. That gives 16 attempts and about 150
        /// s of waiting.
        /// </summary>
        private static int MAX_RETRIES_CONNECT = 15; // 15*10000ms = 2.5m

        /// <summary>
        /// OCP Device state
        /// </summary>
        private OcpDeviceState m_ocpDeviceState;

        /// <summary>
        /// Shadow of the OCA device state
        /// </summary>
        private OcaDeviceState m_ocaDeviceState;

        /// <summary>
        /// Indicates the TFTP transfer is proceeding. Used as a cheat to see when unlockedEvent is coming.
        /// </summary>
        private bool m_bTftpProgressDetect;

        /// <summary>
        /// Event  handler for OCADevice events
        /// </summary>
        private OcaDeviceManagerEventHandler m_ocaDeviceManagerEventHandler;

        /// <summary>
        /// OCA event definition 
        /// </summary>
        private OcaEvent m_ocaEvent;

        /// <summary>
        /// OCA method definition 
        /// </summary>
        private OcaMethod m_method;

        #region Events

        /// <summary>
        /// This event gets triggered on uploader state change.
        /// </summary>
        public event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// Per uploader progress event
        /// </summary>
        public event EventHandler<ProgressEventArgs> UploadProgress;

        #endregion Events

        #region IFirmwareUploadingTask Members

        /// <summary>
        /// Returns the component type this IFirmwareUpdateTask can upload
        /// </summary>
        public OcpComponent ComponentType
        {
            // Like every accessor and public method here, it throws ObjectDisposedException once
            // Dispose has run.
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                // Fixed component. Log messages cast it to DalrenexComponent through int, and the
                // OCA start request casts it to OcaComponent.
                return OcpComponent.NetworkProcessor;
            }
        }

        /// <summary>
        /// Returns the max. concurrent uploads supported by this uploader
        /// </summary>
        public int MaximumConcurrentUploads
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                // Fixed value reported to the scheduler that runs uploaders. The uploader does
                // nothing with it.
                return 100;
            }
        }
        #endregion

        #region IPAddress interface

        public bool UseIpV6
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                return m_useIpV6;
            }
            set
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                m_useIpV6 = value;
            }
        }

        #endregion IPAddress interface

        #region Socket interface

        /// <summary>
        /// Used as the connection target and the TFTP file name stem. It is also the key passed to
        /// the manager's registration type, domain name and service browser lookups, and it is
        /// compared with the host name in failsafe discovery events. It must be set before the
        /// first step.
        /// </summary>
        public string HostOrIpAddress
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                return m_hostOrIpAddress;
            }
            set
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                m_hostOrIpAddress = value;
            }
        }

        /// <summary>
        /// Converted to ushort for the OCP connect and to UInt16 for the OCA connect parameters. In
        /// the default unchecked context, a value above 65535 keeps only its low 16 bits.
        /// </summary>
        public int Port
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                return m_port;
            }
            set
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                m_port = value;
            }
        }

        #endregion Socket interface

        #region NetworkProcessorUploader interface

        /// <summary>
        /// Passed to TftpServerHelper.StartUsingServer in Start to choose the local address from
        /// which the TFTP server serves the image.
        /// </summary>
        public IPAddress LocalIPAddress
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                return m_localIPAddress;
            }
            set
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                m_localIPAddress = value;
            }
        }

        /// <summary>
        /// Selects a secure or insecure session in Connect and Reconnect. It also chooses the
        /// wording of the connection log messages.
        /// </summary>
        public bool Secure
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                return m_secure;
            }
            set
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                m_secure = value;
            }
        }

        #endregion NetworkProcessorUploader interface

        #region Constructors and Destructors

        /// <summary>
        /// Constructor for NetworkProcessorUploader 
        /// </summary>
        public NetworkProcessorUploader()
        {
        }

        /// <summary>
        /// Dispose the object
        /// </summary>
        /// <param name="disposing">If <see langword="true" />, managed objects are going to be released</param>
        protected override void Dispose(bool disposing)
        {
            // The try/finally makes base.Dispose run even if disposing one of the proxies throws.
            try
            {
                // Guard against a second Dispose call. The base class tracks the Disposed flag
                // after base.Dispose runs.
                if (!Disposed)
                {
                    // The command handler controllers are singletons whose events hold delegates
                    // to this instance. Unsubscribing stops them from calling handlers on a
                    // disposed uploader and from keeping it reachable.
                    OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
                    OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;
                    OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;

                    if (null != m_ocpFirmwareManagerProxy)
                    {
                        m_ocpFirmwareManagerProxy.Dispose();
                    }

                    if (null != m_ocaDeviceManagerEventHandler)
                    {
                        m_ocaDeviceManagerEventHandler.Dispose();
                    }

                    if (m_ocaDeviceManagerProxy != null)
                    {
                        m_ocaDeviceManagerProxy.Dispose();
                    }

                    if (m_ocaSubscriptionManagerProxy != null)
                    {
                        m_ocaSubscriptionManagerProxy.Dispose();
                    }

                    if (m_ocaFirmwareManagerProxy != null)
                    {
                        m_ocaFirmwareManagerProxy.Dispose();
                    }

                    if (null != m_ocpDeviceManagerProxy)
                    {
                        m_ocpDeviceManagerProxy.Dispose();
                    }

                    // Releases the wait handle used by WaitForAllDataSent. Any TFTP finished
                    // callback that arrives after this point and tries to Set it will find it
                    // closed.
                    m_dataTransferFinished.Close();

                    m_ocpFirmwareManagerProxy = null;
                    m_ocaDeviceManagerEventHandler = null;
                    m_ocaDeviceManagerProxy = null;
                    m_ocaSubscriptionManagerProxy = null;
                    m_ocaFirmwareManagerProxy = null;
                    m_ocpDeviceManagerProxy = null;

                }
            }
            finally
            {
                // Runs last so that the base class marks the object disposed only after the
                // members above are released.
                base.Dispose(disposing);
            }
        }
        #endregion

        #region Methods
        #region IFirmwareUploadTask Methods

        /// <summary>
        /// Keeps the array reference as passed, with no copy. Connect refuses to proceed while it
        /// is null or empty, and Start hands the same array to the TFTP server under the generated
        /// file name.
        /// </summary>
        public void SetData(byte[] data, int crc)
        {
            if (Disposed)
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }

            m_data = data;
        }

        /// <summary>
        /// One call performs one state's work and may block for several seconds on sleeps or waits.
        /// The caller keeps calling while this returns true; false means Finish has run and
        /// UploadStatus has reported the outcome.
        /// </summary>
        public bool ExecuteUploadStep()
        {
            if (Disposed)
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }

            bool bNextStepPlanned = true;

            // Set asynchronously by OnFailsafeDeviceDiscovered. Forcing Finished before the switch
            // means the abort is completed in this same call, whatever state the upload was in.
            if (m_bFailSafe)
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Device {0} in failsafe, aborting NP uploader", HostOrIpAddress);
            }

            switch (m_uploadState)
            {
                // On the first step: report NotStarted, listen for lost sessions, and learn how
                // the device must be reached.
                case UploadState.Idle:
                    NotifyUploadStatus(FirmwareUploadStatus.NotStarted);
                    OcpCommandHandlerController.Instance.ConnectionLost += OnOcpConnectionLost;
                    OcaCommandHandlerController.Instance.ConnectionLost += OnOcaConnectionLost;

                    // Get the registration type to know if it's a CAP device or OCA Device
                    if (m_firmwareUploadManager != null)
                    {
                        // This string decides every later branch. Known values are the two OCP
                        // service types and the two OCA registration constants. If it is null or
                        // unknown, Connect retries until it fails and Start and Reconnect fail at
                        // once.
                        m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
                        // The domain name is passed only to GetServiceBrowser, together with the
                        // registration type.
                        m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);

                        // Monitor if abort is set due to failsafe
                        m_firmwareUploadManager.FailsafeDeviceDiscovered += OnFailsafeDeviceDiscovered;
                    }

                    // Idle does no connecting itself, so the first connect attempt happens on the
                    // next step.
                    m_uploadState = UploadState.Connecting;
                    break;
                case UploadState.Connecting:
                    Connect();
                    break;
                case UploadState.Starting:
                    Start();
                    break;
                case UploadState.WaitingForStateUpdating:
                    WaitForStateUpdating();
                    break;
                case UploadState.WaitingForAllDataSent:
                    WaitForAllDataSent();
                    break;
                case UploadState.Reconnecting:
                    Reconnect();
                    break;
                // Unsubscribing before Finish stops a late failsafe discovery from setting
                // m_bFailSafe after the outcome has been reported.
                case UploadState.Finished:
                    if (m_firmwareUploadManager != null)
                    {
                        m_firmwareUploadManager.FailsafeDeviceDiscovered -= OnFailsafeDeviceDiscovered;
                    }

                    Finish();
                    // Returning false tells the caller that the upload has ended.
                    bNextStepPlanned = false;
                    break;
            }

            return bNextStepPlanned;
        }

        /// <summary>
        /// Must be called before the first step. The Idle step reads the registration type and
        /// domain name from this manager and subscribes to its failsafe events; a later call misses
        /// both.
        /// </summary>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }
        #endregion IFirmwareUploadTask Methods

        #region Internal Methods

        /// <summary>
        /// Connect to the specified device.
        /// </summary>
        private void Connect()
        {
            // Starts as success and is cleared by any failed check. The single flag then chooses
            // between moving on to Starting and the retry or fail logic at the end.
            bool bSuccess = true;

            // Without data there is nothing to serve over TFTP. This counts as a failed attempt,
            // so it is retried like a network failure and the upload fails after the retries are
            // used up.
            if (m_data == null || m_data.Length == 0)
            {
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port, (DalrenexComponent)(int)ComponentType);
                bSuccess = false;
            }

            // Connect
            if (bSuccess)
            {
                // The OCP path applies to both the normal and the update-mode OCP service types.
                // Registration types are compared case-insensitively.
                if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}",
                              Secure ? " secure" : "n insecure",
                              HostOrIpAddress,
                              Port);
                    IServiceBrowser serviceBrowser = null;

                    if (m_firmwareUploadManager != null)
                    {
                        // The cast yields null if the manager returns some other type, and null is
                        // then passed to Connect.
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }

                    // The session id is kept in a field because OnOcpConnectionLost and
                    // OnOcpDeviceStateChanged compare incoming events with it. Proxies for this
                    // session are only created later, in Start.
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);

                    // Wait for complete initialization of session to avoid command timeouts
                    Thread.Sleep(1000);

                    // On the OCP path, a valid session is all that is checked here. The device
                    // state is read in Start.
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                    }
                    else
                    {
                        OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}", Secure ? "secure" : "insecure", HostOrIpAddress, Port);
                        bSuccess = false;
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                         FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // The current retry count is logged so repeated attempts can be told apart.
                    OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2} retry {3}",
                              Secure ? " secure" : "n insecure",
                              HostOrIpAddress,
                              Port, m_connectRetry);

                    // Cleared before connecting so that an OCA connection-lost event for an
                    // earlier session no longer matches this field.
                    m_ocaSessionID = OcaSessionID.Invalid;

                    // The default PSK identity is used only when no firmware upload manager has
                    // been set.
                    string securityId = DalrenexHostInterface.DefaultPskIdentity;
                    if (m_firmwareUploadManager != null)
                    {
                        securityId = m_firmwareUploadManager.PskIdentity;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }

                    // The OCA session uses UDP, with the host name passed both as the address and
                    // as the last string argument, and no service browser. In contrast, Reconnect
                    // supplies the manager's service browser when it opens a new OCA session.
                    OcaConnectParameters connectParams = new Ocp1ConnectParameters(
                                                                new OcaString(m_hostOrIpAddress),
                                                                new OcaUint16((UInt16)m_port),
                                                                SocketNetworkProtocolType.Udp,
                                                                null,
                                                                new OcaString(m_hostOrIpAddress),
                                                                m_secure,
                                                                new OcaString(securityId));
                    // Connects under the fixed object number FWUT_OCA_NETWORK_ONO taken from the
                    // helper class.
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectParams);

                    Thread.Sleep(1000);

                    if (OcaSessionID.Invalid != m_ocaSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);

                        // GetDeviceState
                        m_ocaDeviceState = OcaDeviceState.None;
                        // On the OCA path the connection counts as usable only if the device
                        // manager answers a GetState request. The proxy is kept for Start, which
                        // disposes it.
                        m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);

                        OcaDeviceState deviceState;
                        // The state read here only goes into m_ocaDeviceState. Start does not
                        // check it before beginning the update.
                        OcaStatus status = m_ocaDeviceManagerProxy.GetState(out deviceState);

                        if (status == OcaStatus.OK)
                        {
                            OcfHostInterface.LogInfo("Device state {0} - {1}:{2}", deviceState, HostOrIpAddress, Port);
                            m_ocaDeviceState = deviceState;
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("Device state failed rc={0} - {1}:{2}", status, HostOrIpAddress, Port);
                            bSuccess = false;
                        }

                        // Tears down the half-built session so that the next attempt starts from
                        // an invalid session id and a null proxy.
                        if (!bSuccess)
                        {
                            m_ocaDeviceManagerProxy.Dispose();
                            m_ocaDeviceManagerProxy = null;
                            OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                            m_ocaSessionID = OcaSessionID.Invalid;
                        }
                    }
                    else
                    {
                        bSuccess = false;
                    }
                }
                else
                {
                    // Reached when the registration type is null or not one of the four known
                    // values. It is still treated as a retryable failure, so the upload fails only
                    // after every retry and sleep has run.
                    OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                    bSuccess = false;
                }
            }

            // Reaching Starting resets the retry counter so that a later Connect starts with the
            // full retry budget.
            if (bSuccess)
            {
                m_connectRetry = 0;
                m_uploadState = UploadState.Starting;
            }
            else
            {
                // Retry counts 0 to 14 sleep and stay in Connecting, so the next step tries again.
                // Once 15 retries have been used, the upload fails.
                if (m_connectRetry < MAX_RETRIES_CONNECT)
                {
                    m_connectRetry++;

                    // The delay and the attempt number are both logged.
                    OcfHostInterface.LogError("Wait {0}ms for next connect attempt {1} on {2}:{3}", CONNECT_RETRY_DELAY, m_connectRetry, HostOrIpAddress, Port);
                    // Blocks the calling thread for 10 s inside this step.
                    Thread.Sleep(CONNECT_RETRY_DELAY);
                }
                else
                {
                    // Finish then releases whatever was created and reports Failed.
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
            }
        }

        /// <summary>
        /// Start upload process
        /// </summary>
        private void Start()
        {
            // OCP start path: create the proxies, claim the TFTP server, check the device state,
            // register the image, then lock the firmware manager and start the update. Each step
            // runs only if the previous ones succeeded.
            if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // Reset so that a stale state from an earlier session cannot pass the operational
                // check below.
                m_ocpDeviceState = OcpDeviceState.None;
                // Copied into a local because OnOcpConnectionLost can set the field to INVALID on
                // another thread while the proxies are being built.
                SessionID ocpSessionID = m_ocpSessionID;
                if (SessionID.INVALID != ocpSessionID)
                {
                    OcfHostInterface.LogInfo("Create proxies for {0}:{1} with sessionID: {2}", HostOrIpAddress, Port, ocpSessionID);

                    // The state-changed subscription keeps m_ocpDeviceState current through
                    // OnOcpDeviceStateChanged. Reconnect relies on this once m_bTrustEvents is
                    // set.
                    m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(ocpSessionID, true);
                    m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;

                    //we currently do not have the event support in the C50 to support the UTP through Network Processor Firmware Proxy
                    m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(ocpSessionID, false);

                    // The TFTP server is shared across uploads. StartUsingServer is paired with
                    // StopUsingServer in Finish, which runs only when m_bTftpServerInUse was set
                    // here.
                    bool bSuccess = TftpServerHelper.StartUsingServer(m_localIPAddress, 5);
                    if (bSuccess)
                    {
                        TftpServerHelper.SessionProgress += OnSessionProgress;
                        TftpServerHelper.SessionFinished += OnSessionFinished;
                        m_bTftpServerInUse = true;
                    }
                    else
                    {
                        OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.",
                                             (DalrenexComponent)(int)ComponentType,
                                             HostOrIpAddress,
                                             Port);
                    }

                    // The device must answer GetState. Its state must include None or Operational;
                    // a state that includes Failsafe alongside either one passes, with a recovery
                    // warning.
                    if (bSuccess)
                    {
                        // Check device state - is it operational?
                        OcpDeviceState deviceState;
                        // A failed request leaves m_ocpDeviceState at None, but the condition
                        // below still fails because the status is not Ok.
                        OcpStatus ocpStatus = m_ocpDeviceManagerProxy.GetState(out deviceState);
                        if (ocpStatus == OcpStatus.Ok)
                        {
                            m_ocpDeviceState = deviceState;
                        }

                        // && binds tighter than ||. The check fails when the status is not Ok, or
                        // when the state has neither the None flag nor the Operational flag.
                        if (OcpStatus.Ok != ocpStatus ||
                            !m_ocpDeviceState.HasFlag(OcpDeviceState.None) &&
                            !m_ocpDeviceState.HasFlag(OcpDeviceState.Operational))
                        {
                            bSuccess = false;

                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Device state request return code {3} and state {4}",
                                                 (DalrenexComponent)(int)ComponentType,
                                                 HostOrIpAddress,
                                                 Port,
                                                     ocpStatus,
                                                     m_ocpDeviceState);
                        }
                        else
                        {
                            // Failsafe alone does not stop the upload here; the update is
                            // attempted as a recovery.
                            if (ocpStatus == OcpStatus.Ok &&
                            m_ocpDeviceState.HasFlag(OcpDeviceState.Failsafe))
                            {
                                OcfHostInterface.LogWarning("Device {0}:{1} state is {2}. Attempting device recovery", HostOrIpAddress, Port, m_ocpDeviceState);
                            }
                        }
                    }

                    // register file name
                    if (bSuccess)
                    {
                        m_imageFileName = (BASE_IMAGE_FILE_NAME + HostOrIpAddress.Replace('.', '_').Replace(':', '_') + IMAGE_FILE_NAME_EXTENSION).ToLowerInvariant();
                        // The log line below is written even when AddData returns false; the
                        // failure then shows up only through bSuccess.
                        bSuccess = TftpServerHelper.AddData(m_imageFileName, m_data);
                        OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
                    }

                    // start upload
                    if (bSuccess)
                    {
                        OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}",
                                             (DalrenexComponent)(int)ComponentType,
                                             HostOrIpAddress,
                                             Port);

                        // The lock must be held before the update can be started. A non-Ok status
                        // is treated as another controller holding the lock.
                        OcpStatus ocpStatus = m_ocpFirmwareManagerProxy.Lock();

                        if (ocpStatus == OcpStatus.Ok)
                        {
                            // The device is told the TFTP server's endpoint and file name and
                            // fetches the image itself. The TFTP events then report how that fetch
                            // is going.
                            ocpStatus = m_ocpFirmwareManagerProxy.BeginCAPModuleUpdate(TftpServerHelper.ServerEndPoint, m_imageFileName);
                            if (ocpStatus != OcpStatus.Ok)
                            {
                                uint unlockHandle;
                                // If the start request fails after a successful lock, an
                                // asynchronous unlock is sent so the lock is not left held. Its
                                // handle is not kept, and no response is awaited.
                                m_ocpFirmwareManagerProxy.BeginUnlock(out unlockHandle, IntPtr.Zero);
                            }
                        }
                        else
                        {
                            bSuccess = false;

                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. FirmwareManager is locked by other controller.",
                                                      (DalrenexComponent)(int)ComponentType,
                                                      HostOrIpAddress,
                                                      Port,
                                                      ocpStatus);
                        }

                        // Catches both a failed Lock and a failed begin request, so either one
                        // marks the upload as failed.
                        if (ocpStatus != OcpStatus.Ok)
                        {
                            bSuccess = false;

                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3}",
                                                 (DalrenexComponent)(int)ComponentType,
                                                 HostOrIpAddress,
                                                 Port,
                                                     ocpStatus);
                        }
                    }

                    // On success, the device is expected to start pulling the file, which
                    // WaitForStateUpdating detects through TFTP progress.
                    if (bSuccess)
                    {
                        m_uploadState = UploadState.WaitingForStateUpdating;
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                    }
                }
                else
                {
                    // Reached if OnOcpConnectionLost cleared the session between Connect and this
                    // step.
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
            }
            else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                     FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {

                // OCA start path: the TFTP server is claimed before the session is checked. So on
                // failure, m_bTftpServerInUse still lets Finish release it.
                bool bSuccess = TftpServerHelper.StartUsingServer(m_localIPAddress, 5);
                if (bSuccess)
                {
                    TftpServerHelper.SessionProgress += OnSessionProgress;
                    TftpServerHelper.SessionFinished += OnSessionFinished;
                    m_bTftpServerInUse = true;
                }
                else
                {
                    OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.",
                                         (DalrenexComponent)(int)ComponentType,
                                         HostOrIpAddress,
                                         Port);
                }

                // register file name
                if (bSuccess)
                {
                    // Same naming rule as the OCP path: np, the host with dots and colons replaced
                    // by underscores, then .dnt, all lowercased.
                    m_imageFileName = (BASE_IMAGE_FILE_NAME + HostOrIpAddress.Replace('.', '_').Replace(':', '_') + IMAGE_FILE_NAME_EXTENSION).ToLowerInvariant();
                    bSuccess = TftpServerHelper.AddData(m_imageFileName, m_data);
                    OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
                }

                // start upload
                if (bSuccess)
                {
                    // Local copy because OnOcaConnectionLost may invalidate the field
                    // concurrently.
                    OcaSessionID ocaSessionID = m_ocaSessionID;
                    if (OcaSessionID.Invalid != ocaSessionID)
                    {
                        // Only this proxy is created here. The device manager proxy comes from
                        // Connect.
                        m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(ocaSessionID);

                        OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}",
                                             (DalrenexComponent)(int)ComponentType,
                                             HostOrIpAddress,
                                             Port);

                        // The OCA request carries the TFTP endpoint as a text address and a port,
                        // built from TftpServerHelper.ServerEndPoint.
                        OcaUint16 serverPort = (OcaUint16)TftpServerHelper.ServerEndPoint.Port;
                        Ocp1NetworkAddress ocpNetworkAddress = new Ocp1NetworkAddress(
                                                                    new OcaString(TftpServerHelper.ServerEndPoint.Address.ToString()),
                                                                    serverPort);
                        OcaString image = new OcaString(m_imageFileName);

                        // As on OCP, the firmware manager must be locked before the passive update
                        // begins. A non-OK status is reported as another controller holding the
                        // lock.
                        OcaStatus ocaStatus = m_ocaFirmwareManagerProxy.Lock();

                        if (ocaStatus == OcaStatus.OK)
                        {
                            // A passive component update means the device fetches the named image
                            // from the given network address. The component code is
                            // NetworkProcessor cast through int and ushort.
                            ocaStatus = m_ocaFirmwareManagerProxy.BeginPassiveComponentUpdate(
                                                                    (OcaComponent)(int)(ushort)(int)ComponentType,
                                                                    (OcaNetworkAddress)ocpNetworkAddress,
                                                                    image);
                            // Releases the lock at once if the update could not be started, so the
                            // device is not left locked.
                            if (ocaStatus != OcaStatus.OK)
                            {
                                m_ocaFirmwareManagerProxy.Unlock();
                            }
                        }
                        else
                        {
                            bSuccess = false;

                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. FirmwareManager locked by other controller",
                                                      (DalrenexComponent)(int)ComponentType,
                                                      HostOrIpAddress,
                                                      Port,
                                                      ocaStatus);
                        }

                        // Covers both a failed Lock and a failed begin request.
                        if (ocaStatus != OcaStatus.OK)
                        {
                            bSuccess = false;

                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3}",
                                                 (DalrenexComponent)(int)ComponentType,
                                                 HostOrIpAddress,
                                                 Port,
                                                 ocaStatus);
                        }
                    }
                    else
                    {
                        bSuccess = false;

                        OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. No connection available",
                                                  (DalrenexComponent)(int)ComponentType,
                                                  HostOrIpAddress,
                                                  Port);
                    }
                }

                // On success every OCA proxy and the session are dropped. Reconnect therefore
                // finds an invalid session on its first pass and builds a new one with event
                // support before unlocking.
                if (bSuccess)
                {
                    if (m_ocaDeviceManagerProxy != null)
                    {
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;
                    }

                    if (m_ocaFirmwareManagerProxy != null)
                    {
                        m_ocaFirmwareManagerProxy.Dispose();
                        m_ocaFirmwareManagerProxy = null;
                    }

                    //Close OCA connection now because the busy device might not accept new requests otherwise.
                    OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                    // Cleared so that OnOcaDeviceManagerStateChanged and OnOcaConnectionLost
                    // ignore events from the closed session.
                    m_ocaSessionID = OcaSessionID.Invalid;

                    // The WaitForStateUpdating and WaitForAllDataSent states are shared with OCP;
                    // only TFTP progress drives them.
                    m_uploadState = UploadState.WaitingForStateUpdating;
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
            }
            else
            {
                // An unknown registration type cannot reach this point after a successful Connect.
                // It is still handled so the state machine always ends in Finished.
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// OCP State (any) change event handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <remarks>Note that the event handler executes on an event receiving thread other than the main state transaction thread</remarks>
        private void OnOcpDeviceStateChanged(object sender, OcpDeviceManagerProxy.StateChangedEventArgs e)
        {
            // Runs on an event thread and only stores the new state. Reconnect reads it when
            // m_bTrustEvents is true.
            OcfHostInterface.LogInfo("OCP State change event received from {0} for session {1} state {2}", HostOrIpAddress, e.SessionID, e.State);
            // Events for other sessions, such as one replaced by a reconnect, are ignored. The
            // warning is skipped when no session is currently held.
            if (m_ocpSessionID == e.SessionID)
            {
                m_ocpDeviceState = e.State;
            }
            else
            {
                if (SessionID.INVALID != m_ocpSessionID)
                {
                    OcfHostInterface.LogWarning("OCP State change received from {0} for session {1} where {2} expected", HostOrIpAddress, e.SessionID, m_ocpSessionID);
                }
            }
        }

        /// <summary>
        /// OCA State (device manager on) change event handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        /// <remarks>Note that the event handler executes on an event receiving thread other than the main state transaction thread</remarks>
        private void OnOcaDeviceManagerStateChanged(object sender, OcaDeviceManagerStateChangedEventArgs e)
        {
            OcfHostInterface.LogInfo("OCA State change event received from {0} for session {1} state {2}", HostOrIpAddress, e.SessionID, e.DeviceState);
            // Fed by the subscription that Reconnect registers for the device manager's
            // property-changed event. Only events for the current OCA session update
            // m_ocaDeviceState.
            if (m_ocaSessionID == e.SessionID)
            {
                m_ocaDeviceState = e.DeviceState;
            }
            else
            {
                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                    OcfHostInterface.LogWarning("OCA State change received from {0} for session {1} where {2} expected", HostOrIpAddress, e.SessionID, m_ocaSessionID);
                }
            }
        }

        /// <summary>
        /// Generic OCP response receive handler 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnOcpResponseReceived(object sender, Ixdalin.CAP.OCP.ResponseReceivedEventArgs e)
        {
            // CHANGE FOR POSSIBLE MULTIPLE UNLOCKED event handling
            lock (m_receivedOcpResponses)
            {
                // Runs on the response thread, so the list is locked. Reconnect takes the same
                // lock before searching it for the unlock handle.
                m_receivedOcpResponses.Add(e.Handle);
            }
        }

        /// <summary>
        /// Generic OCA response receive handler 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnOcaResponseReceived(object sender, Oca.Occ.Proxies.ResponseReceivedEventArgs e)
        {
            // CHANGE FOR POSSIBLE MULTIPLE UNLOCKED event handling
            lock (m_receivedOcaResponses)
            {
                // Subscribed to the OCA firmware manager proxy in Reconnect just before
                // BeginUnlock. It collects every response handle, and Reconnect searches the list
                // for m_ocaCommandHandle.
                m_receivedOcaResponses.Add(e.Handle);
            }
        }

        /// <summary>
        /// Wait until the device is in upgrade state
        /// </summary>
        private void WaitForStateUpdating()
        {
            // update start time if necessary
            if (DateTime.MinValue == m_startWaitUpdatingTime)
            {
                // The start time is set only on the first call and is never reset. Reconnect also
                // measures its own timeout from this same moment.
                m_startWaitUpdatingTime = DateTime.Now;
            }

            // For example, after 121 s without TFTP progress the duration exceeds 120000 ms and
            // the upload fails.
            TimeSpan durationWaitingForUpdateState = DateTime.Now - m_startWaitUpdatingTime;

            // The device does not report an updating state here. The first TFTP progress event for
            // this image, from OnSessionProgress, is taken as proof that it started fetching.
            if (durationWaitingForUpdateState.TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
            {
                // This flag is set on the TFTP callback thread and read here on the stepping
                // thread.
                if (m_bTftpProgressDetect)
                {
                    // Move state - expect a reboot
                    m_uploadState = UploadState.WaitingForAllDataSent;
                    OcfHostInterface.LogInfo("Tftp session in progress {0} on {1}:{2}", (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);
                }
                else
                {
                    // Short sleep so the caller's loop polls about twice a second instead of
                    // spinning.
                    System.Threading.Thread.Sleep(500);
                }
            }
            else
            {
                // The log includes m_ocpDeviceState and m_ocpSessionID even on the OCA path, where
                // they keep their defaults.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}, state is {3} for session {4}",
                                        (DalrenexComponent)(int)ComponentType,
                                        HostOrIpAddress,
                                        Port,
                                        m_ocpDeviceState,
                                        m_ocpSessionID);
            }
        }

        /// <summary>
        /// Wait until all data has been sent
        /// </summary>
        private void WaitForAllDataSent()
        {
            // update start time if necessary
            if (DateTime.MinValue == m_startTransferTime)
            {
                // Set once when the transfer wait begins. The 300000 ms (5 minute) budget is
                // counted from here, not from the start of the upload.
                m_startTransferTime = DateTime.Now;
            }

            // Each step below blocks for up to CONNECT_RETRY_DELAY (10 s), so the overall limit is
            // checked about every 10 s.
            TimeSpan durationWaitingForTransfer = DateTime.Now - m_startTransferTime;

            // wait fully completed updates
            if (durationWaitingForTransfer.TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
            {
                // Signalled by OnSessionFinished, either from the server's finished event or from
                // OnSessionProgress at 100 percent. The AutoResetEvent resets itself when this
                // wait succeeds.
                if (m_dataTransferFinished.WaitOne(CONNECT_RETRY_DELAY))
                {
                    // Only a Success state moves on; m_dataTransferFinishedState was written just
                    // before Set, on the TFTP thread.
                    if (m_dataTransferFinishedState == TftpFinishedEventArgs.TftpFinishedState.Success)
                    {
                        m_uploadState = UploadState.Reconnecting;
                        OcfHostInterface.LogInfo("Sending data finished to upload {0} on {1}:{2}",
                                                (DalrenexComponent)(int)ComponentType,
                                                HostOrIpAddress,
                                                Port);
                    }
                    else
                    {
                        // Any other finish state counts as a failed transfer and goes straight to
                        // Finished.
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Sending data finished to upload {0} on {1}:{2} with error code {3}",
                                                (DalrenexComponent)(int)ComponentType,
                                                HostOrIpAddress,
                                                Port,
                                                m_dataTransferFinishedState);
                    }
                }
            }
            else
            {
                // Reached if no finished signal arrives within 5 minutes of entering this state.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Data not sent in time to upload {0} on {1}:{2}",
                                        (DalrenexComponent)(int)ComponentType,
                                        HostOrIpAddress,
                                        Port);
            }
        }

        /// <summary>
        /// Reconnect to the device after the upload and release the firmware manager lock
        /// </summary>
        private void Reconnect()
        {
            // OCP post-transfer path. While m_startCommandTime is MinValue, it waits for the
            // device to leave Updating, rebuilding the session as needed, and then sends an
            // asynchronous unlock. Once that is set, it polls for the unlock response instead.
            if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // Becomes true once the device is known to have left Updating, either from a
                // trusted event or from a fresh GetState.
                bool bExitState = false;
                // MinValue means no unlock is outstanding, so this pass either waits for the
                // device or sends the unlock.
                if (DateTime.MinValue == m_startCommandTime)
                {
                    // Measured from when WaitForStateUpdating began, not from entering Reconnect.
                    // For example, if the transfer finished 280 s after that, only 20 s remain
                    // here before the 300000 ms limit fails the upload.
                    TimeSpan duration = DateTime.Now - m_startWaitUpdatingTime;

                    if (duration.TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
                    {
                        // Events are trusted only after a successful GetState on the current
                        // session. Before that, a state from an earlier or lost session could
                        // wrongly report the device as out of Updating.
                        if (m_bTrustEvents && !m_ocpDeviceState.HasFlag(OcpDeviceState.Updating))
                        {
                            OcfHostInterface.LogInfo("EVENT: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
                            bExitState = true;
                        }

                        if (!bExitState)
                        {
                            // A session that is INVALID, or that the controller no longer accepts,
                            // sends control to the rebuild branch below.
                            if (SessionID.INVALID != m_ocpSessionID && OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                            {
                                OcpDeviceState ocpDeviceState;

                                // Polling catches the state change when no event was received, for
                                // example right after a new session was opened.
                                OcpStatus ocpStatus = m_ocpDeviceManagerProxy.GetState(out ocpDeviceState);
                                if (ocpStatus == OcpStatus.Ok)
                                {
                                    m_ocpDeviceState = ocpDeviceState;
                                    // A real answer from the device makes later events from this
                                    // session trustworthy, so the next pass can exit without
                                    // polling.
                                    m_bTrustEvents = true; // we have the real state, trust event from now on.

                                    if (!m_ocpDeviceState.HasFlag(OcpDeviceState.Updating))
                                    {
                                        OcfHostInterface.LogInfo("ACTIVE: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
                                        bExitState = true;
                                    }
                                }

                                if (!bExitState)
                                {
                                    // Wait for progress update
                                    System.Threading.Thread.Sleep(500);
                                }
                            }
                            else
                            {
                                // The old proxies belong to the lost session, so they are
                                // unsubscribed and disposed before new ones are made for the new
                                // session.
                                if (m_ocpDeviceManagerProxy != null)
                                {
                                    m_ocpDeviceManagerProxy.StateChanged -= OnOcpDeviceStateChanged;
                                    m_ocpDeviceManagerProxy.Dispose();
                                    m_ocpDeviceManagerProxy = null;
                                }

                                if (m_ocpFirmwareManagerProxy != null)
                                {
                                    m_ocpFirmwareManagerProxy.Dispose();
                                    m_ocpFirmwareManagerProxy = null;
                                }

                                // The session may already be INVALID if OnOcpConnectionLost
                                // disconnected it.
                                if (SessionID.INVALID != m_ocpSessionID)
                                {
                                    OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                                    OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                                    m_ocpSessionID = SessionID.INVALID;
                                }

                                // Re-establish OCP connection
                                OcfHostInterface.LogInfo("Connection lost, trying to make a{0} connection to {1}:{2}",
                                          Secure ? " secure" : "n insecure",
                                          HostOrIpAddress,
                                          Port);

                                IServiceBrowser serviceBrowser = null;

                                if (m_firmwareUploadManager != null)
                                {
                                    serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                                }

                                // The reconnect uses the same arguments as Connect. A failure here
                                // is only logged; the next step finds the session invalid and
                                // tries again, until the 5 minute budget runs out.
                                m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);

                                // Wait for complete initialization of session to avoid command timeouts
                                Thread.Sleep(1000);

                                SessionID ocpSessionID = m_ocpSessionID;

                                // Proxies are rebuilt only for a valid session. Reaching this step
                                // does not set bExitState, so the state is re-read on the next
                                // pass.
                                if (SessionID.INVALID != ocpSessionID)
                                {
                                    OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);

                                    m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(ocpSessionID, true);
                                    m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;

                                    m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(ocpSessionID, false);
                                }
                                else
                                {
                                    OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}",
                                                      Secure ? "secure" : "insecure",
                                                      HostOrIpAddress,
                                                      Port);
                                }
                            }
                        }

                        // The device has left Updating, so the lock taken in Start can now be
                        // released.
                        if (bExitState)
                        {
                            // SUCC: FirmwareManager.Unlock
                            OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                            // Removing before adding keeps exactly one subscription, even when
                            // this branch runs again after a failed unlock or a timeout.
                            OcpCommandHandlerController.Instance.ResponseReceived += OnOcpResponseReceived;
                            // Set before the request is sent so the response phase is active if
                            // the response arrives quickly. If the send fails, it is reset to
                            // MinValue below.
                            m_startCommandTime = DateTime.Now; // feedback receiving thread sees event afterwards

                            // The whole purpose of this loop is that we suspect many uglitches on the OCP protocol failing.
                            // After connect/reconnect lets wait for the response. If connection was trashed, we reconnect and re-try.
                            if (!m_ocpFirmwareManagerProxy.BeginUnlock(out m_ocpCommandHandle, IntPtr.Zero))
                            {
                                // Back to MinValue, so the next step returns to the waiting phase
                                // and tries the unlock again within the overall budget.
                                m_startCommandTime = DateTime.MinValue; // ignore possible faulty event at worst case.
                                OcfHostInterface.LogWarning("ACTIVE: Unable to unlock OcpFirmwareManager with session {0} on {1}:{2} device state now {3}",
                                                            m_ocpSessionID,
                                                            HostOrIpAddress,
                                                            Port,
                                                            m_ocpDeviceState);
                                // A failed send may mean the session is broken, so the stored
                                // state is no longer trusted and the next pass asks the device
                                // again.
                                m_bTrustEvents = false;
                            }
                        }
                    }
                    else
                    {
                        // The device did not leave Updating within 5 minutes of the start of the
                        // updating wait.
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Device not in operational state in time after upload {0} on {1}:{2}",
                                                    (DalrenexComponent)(int)ComponentType,
                                                    HostOrIpAddress,
                                                    Port);
                    }
                }
                else
                {
                    // Compared with m_startCommandTime, which was also taken from DateTime.Now
                    // when the unlock was sent.
                    DateTime utcNow = DateTime.Now;

                    // The response window is WAIT_OPERATIONAL_TIME_OUT + 60000 = 360000 ms (6
                    // minutes) after BeginUnlock, on a session that must still be valid.
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) &&
                        (utcNow - m_startCommandTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT + 60000)
                    {
                        // Same lock as OnOcpResponseReceived, so the list cannot change while it
                        // is searched.
                        Monitor.Enter(m_receivedOcpResponses);
                        // Responses to other commands on the controller also land in the list.
                        // Only the unlock handle ends this phase.
                        if (m_receivedOcpResponses.Contains(m_ocpCommandHandle))
                        {
                            // The list is cleared and the lock released before EndUnlock, so the
                            // response thread is not blocked by that call.
                            m_receivedOcpResponses.Clear();
                            Monitor.Exit(m_receivedOcpResponses); // don't do long term operations with re receive locked

                            // unlock result
                            OcpStatus ocpStatus = m_ocpFirmwareManagerProxy.EndUnlock(m_ocpCommandHandle);
                            // A failed unlock still ends the upload, but Finish reports Failed.
                            if (ocpStatus != OcpStatus.Ok)
                            {
                                m_bFailed = true;
                                OcfHostInterface.LogInfo("Failed to unlock, response {0} for {1} on {2}:{3}", ocpStatus, (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);
                            }
                            else
                            {
                                OcfHostInterface.LogInfo("Did unlock (response {0}) for {1} on {2}:{3}", ocpStatus, (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);
                            }

                            // This controller-wide subscription is no longer needed; Finish and
                            // Dispose remove it again in case this line was never reached.
                            OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                            m_startCommandTime = DateTime.MinValue; // unlock finished

                            // The next step runs Finish.
                            m_uploadState = UploadState.Finished;
                        }
                        else
                        {
                            Monitor.Exit(m_receivedOcpResponses);
                        }
                    }
                    else
                    {
                        // The response did not come within 6 minutes, or the session was lost.
                        // Resetting the start time sends the next step back to the waiting phase,
                        // which reconnects and sends the unlock again if time is left.
                        OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);
                        m_startCommandTime = DateTime.MinValue; // ignore possible faulty event at worst case.
                    }
                }
            }
            else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                     FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // OCA post-transfer path. It has the same two phases as OCP, told apart by
                // m_startCommandTime. Because Start closed the session, the first pass normally
                // takes the rebuild branch.
                if (DateTime.MinValue == m_startCommandTime)
                {
                    // Same budget as OCP: 300000 ms counted from the start of
                    // WaitForStateUpdating.
                    TimeSpan duration = DateTime.Now - m_startWaitUpdatingTime;

                    if (duration.TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
                    {
                        bool bExitState = false;
                        // Events come from the subscription made when the session was rebuilt.
                        // They are trusted only after a successful GetState.
                        if (m_bTrustEvents && !m_ocaDeviceState.HasFlag(OcaDeviceState.Updating))
                        {
                            OcfHostInterface.LogInfo("EVENT: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
                            bExitState = true;
                        }

                        if (!bExitState)
                        {
                            // Right after Start the session is Invalid and m_bTrustEvents is still
                            // false, so this check fails and the session is rebuilt below.
                            if (OcaSessionID.Invalid != m_ocaSessionID && OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                            {
                                OcaDeviceState deviceState;

                                // The device manager proxy exists whenever the session is valid,
                                // because both are set together in the rebuild branch.
                                OcaStatus status = m_ocaDeviceManagerProxy.GetState(out deviceState);
                                if (status == OcaStatus.OK)
                                {
                                    m_ocaDeviceState = deviceState;
                                    m_bTrustEvents = true; // we have the real state, trust event from now on.

                                    if (!m_ocaDeviceState.HasFlag(OcaDeviceState.Updating))
                                    {
                                        OcfHostInterface.LogInfo("ACTIVE: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
                                        bExitState = true;
                                    }
                                }

                                if (!bExitState)
                                {
                                    // Wait for progress update
                                    System.Threading.Thread.Sleep(500);
                                }
                            }
                            else
                            {
                                // Everything tied to the old OCA session, including the local
                                // event handler object and the subscription proxy, is released
                                // before a new session is opened.
                                if (m_ocaDeviceManagerProxy != null)
                                {
                                    m_ocaDeviceManagerProxy.Dispose();
                                    m_ocaDeviceManagerProxy = null;
                                }

                                if (m_ocaFirmwareManagerProxy != null)
                                {
                                    m_ocaFirmwareManagerProxy.Dispose();
                                    m_ocaFirmwareManagerProxy = null;
                                }

                                // The handler is registered as an object in the root block. It is
                                // removed there before disposal so the block no longer dispatches
                                // events to it.
                                if (null != m_ocaDeviceManagerEventHandler)
                                {
                                    OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);
                                    m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;
                                    m_ocaDeviceManagerEventHandler.Dispose();
                                    m_ocaDeviceManagerEventHandler = null;
                                }

                                if (null != m_ocaSubscriptionManagerProxy)
                                {
                                    m_ocaSubscriptionManagerProxy.Dispose();
                                    m_ocaSubscriptionManagerProxy = null;
                                }

                                // After Start or OnOcaConnectionLost the session is already
                                // Invalid, and this disconnect is skipped.
                                if (OcaSessionID.Invalid != m_ocaSessionID)
                                {
                                    OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                                    OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                                    m_ocaSessionID = OcaSessionID.Invalid;
                                }

                                // Re-establish OCA connection
                                OcfHostInterface.LogInfo("OcaConnection lost, trying to make a{0} connection to {1}:{2}",
                                          Secure ? " secure" : "n insecure",
                                          HostOrIpAddress,
                                          Port);

                                // Unlike Connect, the OCA reconnect passes the manager's service
                                // browser, cast to DalrenexServiceBrowser, which becomes null if
                                // the manager returns another type.
                                DalrenexServiceBrowser serviceBrowser = null;

                                string securityId = DalrenexHostInterface.DefaultPskIdentity;
                                if (m_firmwareUploadManager != null)
                                {
                                    serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as DalrenexServiceBrowser;
                                    securityId = m_firmwareUploadManager.PskIdentity;
                                }
                                else
                                {
                                    OcfHostInterface.LogWarning("Firmware manager == NULL");
                                }

                                // Apart from the service browser, the parameters match Connect:
                                // UDP, the configured host and port, the Secure flag and the PSK
                                // identity.
                                OcaConnectParameters connectParams = new Ocp1ConnectParameters(
                                                                new OcaString(m_hostOrIpAddress),
                                                                new OcaUint16((UInt16)m_port),
                                                                SocketNetworkProtocolType.Udp,
                                                                serviceBrowser,
                                                                new OcaString(m_hostOrIpAddress),
                                                                m_secure,
                                                                new OcaString(securityId));

                                // Uses the same fixed object number as Connect.
                                m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectParams);

                                // Wait for complete initialization of session to avoid command timeouts
                                Thread.Sleep(1000);

                                OcaSessionID ocaSessionID = m_ocaSessionID;
                                if (OcaSessionID.Invalid != ocaSessionID)
                                {
                                    OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);

                                    // Recreated so that GetState can be polled on the new session.
                                    m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(ocaSessionID);

                                    // A local event handler object gets a fresh object number from
                                    // the root block. Its StateChanged event feeds
                                    // OnOcaDeviceManagerStateChanged.
                                    m_ocaDeviceManagerEventHandler = new OcaDeviceManagerEventHandler(OcaBlock.GetNewObjectNumber(), new OcaBoolean(false), new OcaString("DeviceManagerEventHandler"));
                                    // Adding it to the root block lets incoming notifications
                                    // addressed to its object number reach it.
                                    OcaBlock.RootBlock.AddObject(m_ocaDeviceManagerEventHandler);
                                    m_ocaDeviceManagerEventHandler.StateChanged += OnOcaDeviceManagerStateChanged;

                                    m_ocaSubscriptionManagerProxy = new OcaSubscriptionManagerProxy(ocaSessionID);
    
                                    // m_method and m_ocaEvent are kept in fields because Finish
                                    // needs the same pair to remove the subscription.
                                    m_method = new OcaMethod(m_ocaDeviceManagerEventHandler.ObjectNumber, Oca.Occ.ControlClasses.Agents.OcaEventHandler.OnEventMethodID);
                                    // The subscribed event is the property-changed event of the
                                    // device manager object targeted by m_ocaDeviceManagerProxy.
                                    m_ocaEvent = new OcaEvent(m_ocaDeviceManagerProxy.TargetONo, Oca.Occ.Proxies.Events.OcaRootEventHandler.PropertyChangedEventID);
                                    // Reliable delivery, with an empty context blob and an empty
                                    // network address. A failed subscription is only logged; state
                                    // is then learned by polling GetState.
                                    OcaStatus status = m_ocaSubscriptionManagerProxy.AddSubscription(m_ocaEvent, m_method, new OcaBlob(new OcaUint8[] { }), OcaNotificationDeliveryMode.Reliable, new Ocp1NetworkAddress(new OcaString(""), new OcaUint16(0)));
                                    if (status != OcaStatus.OK)
                                    {
                                        OcfHostInterface.LogError("Failed to add device manager property changed event subscription. Result {0}", status);
                                    }

                                    // The firmware manager proxy for the new session is needed for
                                    // the unlock once the device has left Updating.
                                    m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(ocaSessionID);
                                }
                                else
                                {
                                    OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}",
                                                      Secure ? "secure" : "insecure",
                                                      HostOrIpAddress,
                                                      Port);
                                }
                            }
                        }

                        // The device has left Updating; the lock taken in Start can now be
                        // released on this session.
                        if (bExitState)
                        {
                            // SUCC: FirmwareManager.Unlock
                            m_ocaFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;
                            // Set before the request so the response phase is active as soon as it
                            // is sent. It is reset to MinValue below if sending fails.
                            m_startCommandTime = DateTime.Now; // feedback receiving thread sees event afterwards

                            // The whole purpose of this loop is that we suspect many uglitches on the OCP protocol failing.
                            // After connect/reconnect lets wait for the response. If connection was trashed, we reconnect and re-try.
                            if (!m_ocaFirmwareManagerProxy.BeginUnlock(out m_ocaCommandHandle, IntPtr.Zero))
                            {
                                // Back to the waiting phase; the next pass re-reads the state
                                // before another unlock attempt.
                                m_startCommandTime = DateTime.MinValue; // ignore possible faulty event at worst case.
                                OcfHostInterface.LogWarning("ACTIVE: Unable to unlock OcaFirmwareManager with session {0} on {1}:{2} device state now {3}",
                                                            m_ocaSessionID,
                                                            HostOrIpAddress,
                                                            Port,
                                                            m_ocaDeviceState);
                                // The next pass asks the device again instead of relying on
                                // events.
                                m_bTrustEvents = false;
                            }
                        }
                    }
                    else
                    {
                        // The device stayed in Updating for more than 5 minutes after the start of
                        // the updating wait.
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Device not in operational state in time after upload {0} on {1}:{2}",
                                                    (DalrenexComponent)(int)ComponentType,
                                                    HostOrIpAddress,
                                                    Port);
                    }
                }
                else
                {
                    // Compared with m_startCommandTime, which was also set from DateTime.Now.
                    DateTime utcNow = DateTime.Now;

                    // Like OCP, the unlock response is awaited for up to 360000 ms on a session
                    // that must still be valid.
                    if (OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID) &&
                        (utcNow - m_startCommandTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT + 60000)
                    {
                        // Same lock as OnOcaResponseReceived.
                        Monitor.Enter(m_receivedOcaResponses);
                        if (m_receivedOcaResponses.Contains(m_ocaCommandHandle))
                        {
                            m_receivedOcaResponses.Clear();
                            Monitor.Exit(m_receivedOcaResponses); // don't do long term operations with re receive locked

                            // unlock result
                            OcaStatus status = m_ocaFirmwareManagerProxy.EndUnlock(m_ocaCommandHandle);

            // Logged before the status is checked, so every end-unlock result is visible.
            OcfHostInterface.LogInfo("End unlock response {0} for {1} on {2}:{3}",
                                        status,
                                        (DalrenexComponent)(int)ComponentType,
                                        HostOrIpAddress,  
                                        Port);
                                
                            // Only a non-OK status takes the recovery or failure path.
                            if (status != OcaStatus.OK)
                            {
                                // Locked gets a recovery attempt: wait, take the lock again, then
                                // release it with a blocking Unlock.
                                if (OcaStatus.Locked == status)
                                {
                                    // The firmware manager is still locked
                                    // Attempt a wait and relock connection.
                                    Thread.Sleep(90000);
                                    // This line runs after a 90 s blocking sleep inside this step.
                                    // If this Lock does not return OK, m_bFailed is left
                                    // unchanged.
                                    status = m_ocaFirmwareManagerProxy.Lock();
                                    OcfHostInterface.LogWarning("Re-aquire lock response {0} for {1} on {2}:{3}", status, (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);

                                    if (status == OcaStatus.OK)
                                    {
                                        // try unlock again
                                        status = m_ocaFirmwareManagerProxy.Unlock();
                                        OcfHostInterface.LogWarning("Drop lock response {0} for {1} on {2}:{3}", status, (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);
                                        // Only a failed Unlock after a successful re-lock marks
                                        // the upload as failed.
                                        if (status != OcaStatus.OK)
                                        {
                                            m_bFailed = true;
                                        } // else success so return ok. and flag will remain as it was earlier
                                    }
                                }
                                else
                                {
                                    // Any status other than OK or Locked fails the upload.
                                    m_bFailed = true;
                                }
                            }

                            // The response collector is detached from this proxy before the state
                            // moves to Finished.
                            m_ocaFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                            m_startCommandTime = DateTime.MinValue; // unlock finished

                            // Reached whatever the unlock result was; m_bFailed decides what
                            // Finish reports.
                            m_uploadState = UploadState.Finished;
                        }
                        else
                        {
                            Monitor.Exit(m_receivedOcaResponses);
                        }
                    }
                    else
                    {
                        // Timeout or lost session: the next step returns to the waiting phase,
                        // which may rebuild the session and unlock again while time remains.
                        OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);
                        m_startCommandTime = DateTime.MinValue; // ignore possible faulty event at worst case.
                    }
                }
            }
            else
            {
                // Kept for completeness so that an unknown type still ends in Finished with a
                // failure.
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Finish uploading
        /// </summary>
        private void Finish()
        {
            // Releases resources in this order: subscriptions, TFTP data and server, proxies,
            // event handler, subscription, sessions. It reports the outcome last, so listeners see
            // it only after cleanup.
            OcfHostInterface.LogInfo("Finish uploading {0} on {1}:{2}.", (DalrenexComponent)(int)ComponentType, HostOrIpAddress, Port);

            // The same unsubscriptions as Dispose. Removing a handler that was never added has no
            // effect, so this is fine after a failure in any state.
            OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
            OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;
            OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;

            // The file name is set only by Start, so nothing is removed when the upload failed
            // earlier.
            if (null != m_imageFileName)
            {
                TftpServerHelper.RemoveData(m_imageFileName);
                OcfHostInterface.LogInfo("Removed file '{0}' from TFTP server", m_imageFileName);
            }

            // StopUsingServer is paired with the StartUsingServer call in Start and runs only if
            // that call succeeded.
            if (m_bTftpServerInUse)
            {
                TftpServerHelper.SessionFinished -= OnSessionFinished;
                TftpServerHelper.SessionProgress -= OnSessionProgress;
                TftpServerHelper.StopUsingServer();
            }

            // Each proxy is checked for null because a failure can reach Finish before it was
            // created, or after Reconnect or Start already disposed it.
            if (null != m_ocpDeviceManagerProxy)
            {
                m_ocpDeviceManagerProxy.StateChanged -= OnOcpDeviceStateChanged;
                m_ocpDeviceManagerProxy.Dispose();
                m_ocpDeviceManagerProxy = null;
            }

            if (null != m_ocpFirmwareManagerProxy)
            {
                m_ocpFirmwareManagerProxy.Dispose();
                m_ocpFirmwareManagerProxy = null;
            }

            if (null != m_ocaDeviceManagerProxy)
            {
                m_ocaDeviceManagerProxy.Dispose();
                m_ocaDeviceManagerProxy = null;
            }

            if (null != m_ocaFirmwareManagerProxy)
            {
                m_ocaFirmwareManagerProxy.Dispose();
                m_ocaFirmwareManagerProxy = null;
            }

            // The handler exists only if the OCA Reconnect rebuilt the session. It is removed from
            // the root block before disposal.
            if (null != m_ocaDeviceManagerEventHandler)
            {
                OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);
                m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;
                m_ocaDeviceManagerEventHandler.Dispose();
                m_ocaDeviceManagerEventHandler = null;
            }

            // The remote subscription can only be removed while a session exists. Otherwise the
            // proxy is just disposed.
            if (null != m_ocaSubscriptionManagerProxy)
            {
                // m_ocaEvent and m_method were set together with this proxy in Reconnect.
                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                    m_ocaSubscriptionManagerProxy.RemoveSubscription(m_ocaEvent, m_method);
                }
                m_ocaSubscriptionManagerProxy.Dispose();
                m_ocaSubscriptionManagerProxy = null;
            }

            // Sessions already closed by a connection-lost handler or by Start are INVALID and
            // skipped.
            if (SessionID.INVALID != m_ocpSessionID)
            {
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }

            if (OcaSessionID.Invalid != m_ocaSessionID)
            {
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }

            // m_bFailed is set by any failed step, including a failsafe abort. A failed unlock
            // also counts as failed.
            if (m_bFailed)
            {
                NotifyUploadStatus(FirmwareUploadStatus.Failed);
            }
            else
            {
                // On success, progress is forced to 100. TFTP progress covers only the transport
                // part of the scale.
                NotifyUploadStatus(FirmwareUploadStatus.Finished);
                NotifyUploadProgress(100);
            }
        }

        /// <summary>
        /// Notify subscribers about a status change
        /// </summary>
        /// <param name="status"></param>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            // Raised on the thread that runs ExecuteUploadStep.
            if (UploadStatus != null)
            {
                UploadStatus.Invoke(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
            }
        }

        /// <summary>
        /// Notify subscribers about a progress change
        /// </summary>
        /// <param name="progress"></param>
        private void NotifyUploadProgress(double progress)
        {
            // Raised from OnSessionProgress on the TFTP thread, and from Finish on the stepping
            // thread.
            if (UploadProgress != null)
            {
                UploadProgress.Invoke(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
            }
        }

        /// <summary>
        /// Handle the progress from the TFTP server
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnSessionProgress(object sender, TftpProgressEventArgs e)
        {
            // The TFTP server is shared, so events for other uploads' files are filtered out by
            // name.
            if (e.FileName.Equals(m_imageFileName, StringComparison.OrdinalIgnoreCase))
            {
                // This first progress event is what WaitForStateUpdating treats as the device
                // having begun its update.
                if (m_bTftpProgressDetect == false)
                {
                    m_bTftpProgressDetect = true;
                }

                // Transfer progress is reported within the span from 0.0 to
                // DATA_TRANSPORT_PROGRESS_PART (80.0), with e.Progress counted out of 100.0. The
                // final 100 comes from Finish after the unlock.
                NotifyUploadProgress(ProgressCalculator.CalculateProgress(0.0,
                                                                          DATA_TRANSPORT_PROGRESS_PART,
                                                                          e.Progress,
                                                                          100.0));
                // At 100 percent the finish handler is called directly with Success.
                // WaitForAllDataSent is then woken without waiting for the server's own finished
                // event.
                if (100 == e.Progress)
                {
                    OcfHostInterface.LogInfo("File transfer 100% {0}", m_imageFileName);

                    // prepare a state detection on 0% if we miss the 100% progress by late thread execution.
                    // We don't want to wait for 10s here, so executing the event handler from here.
                    OnSessionFinished(sender, new TftpFinishedEventArgs(e.Host, e.Port, e.FileName, TftpFinishedEventArgs.TftpFinishedState.Success));
                }
            }
        }

        /// <summary>
        /// Handle the finish state from the TFTP server
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnSessionFinished(object sender, TftpFinishedEventArgs e)
        {
            // Ordinal, case-sensitive match against the lowercased name registered in Start.
            if (e.FileName.Equals(m_imageFileName))
            {
                // The state is written before the event is set so that WaitForAllDataSent reads it
                // after waking.
                m_dataTransferFinishedState = e.State;
                // Set returns false if the handle cannot be signalled, for example after Dispose
                // has closed it. This is only logged.
                if (!m_dataTransferFinished.Set())
                {
                    OcfHostInterface.LogInfo("The data transfer finished event could not be signalled");
                }
            }
        }

        /// <summary>
        /// Handle any discovered device 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnFailsafeDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            // check if discovered device is this device and enter failsafe mode
            if (e.Added && e.HostName == HostOrIpAddress)
            {
                // Set failsafe mode
                m_bFailSafe = true;
            }
        }

        #endregion Internal Methods

        #region OCA event handling

        /// <summary>
        /// Connection was lost, close the OCA session
        /// </summary>
        private void OnOcaConnectionLost(object sender, Oca.Ocf.ConnectionLostEventArgs e)
        {
            // Only the session held by this uploader is closed. Setting Invalid makes Reconnect
            // rebuild the session on its next pass.
            if (m_ocaSessionID == e.SessionID)
            {
                OcfHostInterface.LogInfo("OCA connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                // Disconnect is called so the controller also releases the session that was
                // reported lost.
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                // Start and Reconnect copy this field into a local before use because it can
                // change here on another thread.
                m_ocaSessionID = OcaSessionID.Invalid;
            }
        }
        /// <summary>
        /// Connection was lost, close the OCP session
        /// </summary>
        private void OnOcpConnectionLost(object sender, Ixdalin.CAP.OCP.ConnectionLostEventArgs e)
        {
            // Events for sessions of other uploaders on the shared controller are ignored.
            if (m_ocpSessionID == e.SessionID)
            {
                OcfHostInterface.LogInfo("OCP connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                // An INVALID session leads Reconnect to dispose the OCP proxies and reconnect, and
                // Start to fail if this happens before it runs.
                m_ocpSessionID = SessionID.INVALID;
            }
        }
        #endregion

        #endregion Methods
    }
}
