/*
 * Drives a firmware upload of a host processor image to one networked device as a state machine
 * that advances by one state per call to ExecuteUploadStep, until that method returns false. Each
 * step does a small amount of work and then records the next state. The path runs from parameter
 * checks through connect, start and waiting for the device to drop and come back. It then sends
 * 1024-byte packets and verifies the CRC, resets the device and reconnects to check that it
 * restarted. Both OCP and OCA sessions are used, chosen by the device's advertised registration
 * type, which the DeviceDiscovered handler can change mid-upload. Connection-lost and response
 * handlers update the shared session fields and the received-handle list that the polling steps
 * read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using ResponseReceivedEventArgs = Ixdalin.CAP.OCP.ResponseReceivedEventArgs;
using Oca.Ocf;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Managers;
using Oca.Ocp1;
using Oca.HostInterface.Interfaces;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.HostProcessor
{
    /// <summary>
    /// Class for uploading a host processor image to a specific device
    /// </summary>
    public class HostProcessorUploader : BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        #region Constants

        /// <summary>
        /// Passed as the object name to every ObjectDisposedException that the properties and
        /// public methods throw once the instance is disposed.
        /// </summary>
        private const string OBJECT_NAME = "HostProcessorUploader";
        /// <summary>
        /// Connect keeps retrying for this long, measured from its first call, before it marks the
        /// upload failed. 120 * 1000 gives 120 000 ms, which is two minutes.
        /// </summary>
        private const int INITIAL_CONNECT_TIME_OUT = 120 * 1000;
        /// <summary>
        /// Read once when the type is initialized. If the setting is absent the null-coalescing
        /// fallback "30000" applies, and a non-numeric value makes int.Parse throw during type
        /// initialization. WaitForDisconnect gives up waiting for the device to drop the session
        /// after this many milliseconds and then disconnects itself.
        /// </summary>
        private static readonly int DISCONNECT_TIME_OUT = int.Parse(System.Configuration.ConfigurationManager.AppSettings["DisconnectTimeout"] ?? "30000"); // app setting, ms
        /// <summary>
        /// Maximum time in milliseconds that WaitForReconnect keeps trying to open the OCP update
        /// session. It defaults to 60 000 when the setting is missing. The window restarts whenever
        /// a retry resets m_startReconnectTime to DateTime.MinValue.
        /// </summary>
        private static readonly int RECONNECT_TIME_OUT = int.Parse(System.Configuration.ConfigurationManager.AppSettings["ReconnectTimeout"] ?? "60000"); // app setting, ms
        /// <summary>
        /// Reset wait window in milliseconds for devices other than those flagged by
        /// m_bArniDetected, default 120 000. It bounds WaitForResetFinished and is also the time
        /// span passed to the asymptotic progress calculation.
        /// </summary>
        private static readonly int RESET_TIME_OUT = int.Parse(System.Configuration.ConfigurationManager.AppSettings["ResetTimeout"] ?? "120000"); // app setting, ms
        /// <summary>
        /// Longer reset window used instead of RESET_TIME_OUT when Start found one of the two model
        /// GUIDs that set m_bArniDetected. It is 300 000 ms, five minutes.
        /// </summary>
        private const int RESET_TIME_OUT_ARNI = 300 * 1000;
        /// <summary>
        /// In the OCP update registration state, WaitForResetFinished only sends a service
        /// reconfirm once this many milliseconds have elapsed since the reset wait began.
        /// </summary>
        private const int RECONFIRM_TIME = 2 * 1000;

        /// <summary>
        /// Shared by SendData and VerifyData as the limit for one outstanding asynchronous command.
        /// It is measured from m_startCommandTime to the step that sees the matching response
        /// handle.
        /// </summary>
        private const int ADD_DATA_TIME_OUT = 30 * 1000;
        /// <summary>
        /// Upper bound of each packet payload. An image of 2500 bytes is sent as packets of 1024,
        /// 1024 and 452 bytes, numbered 1, 2 and 3.
        /// </summary>
        private const uint MAX_NUMBER_OF_BYTES_PER_PACKET = 1024;

        /// <summary>
        /// Progress span reserved for data transfer. Sending reports progress in the 0 to 80 range,
        /// and the reset wait covers the remaining 20 up to the 100 reported by Finish.
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 80.0;

        /// <summary>
        /// Budget of reconnect-and-restart attempts shared by every send failure path. A retry is
        /// allowed while m_bootloaderRetryCount is below 5, so counts 0 to 4 give five retries and
        /// the sixth failure goes to Resetting as failed.
        /// </summary>
        private const int MAX_BOOTLOADER_RETRY = 5;
        /// <summary>
        /// Used as the limit on service reconfirms in WaitForResetFinished. The check is &lt;=, so
        /// reconfirms are sent at counts 0 through 3 (four in all) and the next one marks the
        /// upload failed.
        /// </summary>
        private const int MAX_WAIT_FOR_RECONNECT_RETRY = 3;
        #endregion

        #region Types

        /// <summary>Defines the different states that can occur during the upload process.</summary>
        private enum UploadState
        {
            /// <summary>The upload did not started right now.</summary>
            Idle,

            /// <summary>Checking the parameters of the upload.</summary>
            CheckParameters,

            /// <summary>Connecting the device.</summary>
            Connecting,

            /// <summary>Starting the upload.</summary>
            Starting,

            /// <summary>Waiting for the disconnect of the device.</summary>
            WaitingForDisconnect,

            /// <summary>Waiting for the device to reconnect.</summary>
            WaitingForReconnect,

            /// <summary>Sending data to the device.</summary>
            SendingData,

            /// <summary>Verifying the received data.</summary>
            VerifyingData,

            /// <summary>Resetting the device after the upload.</summary>
            Resetting,

            /// <summary>Waiting for the device to acknowledge the reset.</summary>
            WaitingForResetFinished,

            /// <summary>The upload has finished.</summary>
            Finished
        }
        #endregion

        #region Private fields

        private bool m_useIpV6;
        /// <summary>
        /// Used as the connect target and as the key for the manager's registration type, domain
        /// name and port lookups. OnDeviceDiscovered compares discovered host names against it
        /// case-insensitively.
        /// </summary>
        private String m_hostOrIpAddress;
        private int m_port;
        private System.Net.IPAddress m_localIPAddress;
        private bool m_secure;

        /// <summary>
        /// Image bytes as handed to SetData, kept by reference. CheckParameters rejects null or
        /// empty, and SendData slices it into packets by m_bytesSent.
        /// </summary>
        private byte[] m_data;
        /// <summary>
        /// CRC passed unchanged to BeginVerifyHostProcessorImage so the device can check the
        /// assembled image.
        /// </summary>
        private uint m_crc;

        /// <summary>
        /// Current step of the state machine. It starts at Idle, the enum default, and every
        /// private step method writes the next value here.
        /// </summary>
        private UploadState m_uploadState;
        /// <summary>
        /// SessionID.INVALID means no OCP session. Besides the step methods, OnOcpConnectionLost
        /// can reset it on a connection-lost event, which is how WaitForDisconnect and SendData
        /// learn that the device dropped the link.
        /// </summary>
        private SessionID m_ocpSessionID;
        private OcaSessionID m_ocaSessionID;
        /// <summary>
        /// OCP proxies are created on a session and disposed and nulled whenever that session is
        /// abandoned. The null checks in Reset and Dispose depend on that.
        /// </summary>
        private OcpDeviceManagerProxy m_ocpDeviceManagerProxy;
        private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy;
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;
        private OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy;
        /// <summary>
        /// Each DateTime.MinValue here is a sentinel for "timer not started". The owning step
        /// stamps DateTime.Now on its first call and measures elapsed time against it on later
        /// calls. m_startCommandTime doubles as the flag for an outstanding asynchronous command.
        /// </summary>
        private DateTime m_startInitialConnectTime = DateTime.MinValue;
        private DateTime m_startDisconnectTime = DateTime.MinValue;
        private DateTime m_startReconnectTime = DateTime.MinValue;
        private DateTime m_startResetTime = DateTime.MinValue;
        private DateTime m_startCommandTime = DateTime.MinValue;
        /// <summary>
        /// Sequence number of the last packet sent. It is incremented before each send, so the
        /// first packet is number 1, and a retry sets it back to 0 so the image restarts at packet
        /// 1.
        /// </summary>
        private uint m_packetNumber;
        /// <summary>
        /// Size of the packet currently in flight. It is added to m_bytesSent only after
        /// EndAddHostProcessorImageData returns OK.
        /// </summary>
        private uint m_bytesToSend;
        /// <summary>
        /// Count of bytes the device has acknowledged. It is the offset of the next packet, and the
        /// transfer is complete when it equals m_data.Length.
        /// </summary>
        private int m_bytesSent;
        /// <summary>
        /// Handle returned by the Begin call of the outstanding add-data or verify command. The
        /// polling steps look for it in m_receivedResponses.
        /// </summary>
        private uint m_commandHandle;
        /// <summary>
        /// Filled by OnResponseReceived with the handle of every response it sees, whatever command
        /// it belongs to. It is emptied as a whole once the awaited handle is found. All access
        /// locks the list object itself.
        /// </summary>
        private List<uint> m_receivedResponses = new List<uint>();
        /// <summary>
        /// Once set, this is never cleared during an upload, so Finish reports Failed even if later
        /// steps such as the reset complete normally.
        /// </summary>
        private bool m_bFailed;
        /// <summary>
        /// Registration type of the device's advertised service. It is read from the manager in the
        /// Idle step, overwritten by OnDeviceDiscovered and cleared to empty by
        /// WaitForResetFinished. Every step branches on it, so it decides whether OCP or OCA code
        /// runs.
        /// </summary>
        private String m_registrationType;
        private String m_domainName;
        /// <summary>
        /// Number of service reconfirms sent while waiting for the reset to finish. It is reset to
        /// 0 in the Idle step and compared against MAX_WAIT_FOR_RECONNECT_RETRY.
        /// </summary>
        private int m_waitForReconfirmSent;
        private IFirmwareUploadManager m_firmwareUploadManager;
        /// <summary>
        /// Counts reconnect-and-restart retries across the whole transfer and verify phase.
        /// Timeouts, lost sessions and rejected sends all draw on it, and only the Idle step sets
        /// it back to 0.
        /// </summary>
        private int m_bootloaderRetryCount;
        /// <summary>
        /// Set only in the OCA branch of Start from the device model GUID. It selects
        /// RESET_TIME_OUT_ARNI over RESET_TIME_OUT.
        /// </summary>
        private bool m_bArniDetected;
        #endregion

        #region Events


        /// <summary>Event that is triggered if the upload status has changed.</summary>
        public event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// Event that is triggered if the upload progress has changed 
        /// (only useful if uploading started with use UploadImage(string, ushort, bool, System.Net.IPAddress)).
        /// </summary>
        public event EventHandler<ProgressEventArgs> UploadProgress;

        #endregion

        #region Public properties

        /// <summary>The OCP component that represents the host processor.</summary>
        public OcpComponent ComponentType
        {
            // Always HostProcessor while the instance is not disposed. The logs cast it through
            // UInt16 to another component enum, and Start casts it to OcaComponent for the OCA
            // begin call.
            get
            {
                if (!Disposed)
                {
                    return OcpComponent.HostProcessor;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// The maximum number of uploads that may be executed concurrently.
        /// </summary>
        public int MaximumConcurrentUploads
        {
            get
            {
                if (!Disposed)
                {
                    // Int32.MaxValue places no limit of its own on how many instances the caller
                    // runs at once.
                    return Int32.MaxValue;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// <c>true</c> if the IPv6 protocol should be used instead oder IPv4.
        /// </summary>
        public bool UseIpV6
        {
            get
            {
                if (!Disposed)
                {
                    return m_useIpV6;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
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
        /// The hostname or IP address of the target device. 
        /// This value has to be set before a firmware image upload can be started.
        /// </summary>
        public string HostOrIpAddress
        {
            get
            {
                if (!Disposed)
                {
                    return m_hostOrIpAddress;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
            set
            {
                if (!Disposed)
                {
                    // The value is stored without validation. A null or wrong host only shows up
                    // later as failed connects or as lookups that find no device.
                    m_hostOrIpAddress = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// The port on the target device. This value has to be set before a firmware image upload can be started.
        /// </summary>
        public int Port
        {
            get
            {
                if (!Disposed)
                {
                    return m_port;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
            set
            {
                if (!Disposed)
                {
                    // Besides callers, the upload itself rewrites this when a port change is
                    // detected. Connect, WaitForResetFinished and OnDeviceDiscovered all do so,
                    // and the next connect attempt uses the new port.
                    m_port = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// The IP address of the local network adapter to be used or <c>null</c> if any local IP address can be used.
        /// </summary>
        public System.Net.IPAddress LocalIPAddress
        {
            get
            {
                if (!Disposed)
                {
                    return m_localIPAddress;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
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
        /// <c>true</c> if the secure protocoll should be used, <c>false</c> if the insecure protocoll should be used.
        /// </summary>
        public bool Secure
        {
            get
            {
                if (!Disposed)
                {
                    return m_secure;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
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
        /// <summary>Initializes a new instance of the <see cref="HostProcessorUploader"/> class.</summary>
        public HostProcessorUploader()
        {
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Sets the data which should be sent the the target device.
        /// </summary>
        /// <param name="data">The data which should be uploaded to the target device.</param>
        /// <param name="crc">The CRC of the image file.</param>
        public void SetData(byte[] data, int crc)
        {
            if (!Disposed)
            {
                // The array reference is stored as given, so the uploader and the caller share the
                // same array during the upload.
                m_data = data;
                // The int to uint cast keeps the bit pattern in the default unchecked context. A
                // CRC passed as -1 becomes 4294967295.
                m_crc = (uint)crc;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>Executes one upload step. This method is nonblocking.</summary>
        /// <returns><c>true</c> if upload step was executed, <c>false</c> if upload is finished.</returns>
        public bool ExecuteUploadStep()
        {
            if (!Disposed)
            {
                // Only the Finished case sets this to false, so every other state reports that
                // more steps follow, including states that ended the upload's work but have not
                // reached Finished yet.
                bool bMoreSteps = true; // continue with next call to this method

                switch (m_uploadState)
                {
                    case UploadState.Idle:
                        {
                            // Subscribed once per upload here and removed in the Finished case.
                            // The handlers clear the matching session field when the controller
                            // reports a lost connection.
                            OcpCommandHandlerController.Instance.ConnectionLost += new EventHandler<Ixdalin.CAP.OCP.ConnectionLostEventArgs>(OnOcpConnectionLost);
                            OcaCommandHandlerController.Instance.ConnectionLost += new EventHandler<Oca.Ocf.ConnectionLostEventArgs>(OnOcaConnectionLost);
                            // Per-upload counters are reset here so that an instance that has gone
                            // back to Idle starts with a fresh reconfirm budget.
                            m_waitForReconfirmSent = 0;
                            if (null != m_firmwareUploadManager)
                            {
                                // Without a manager these stay null. Every registration type
                                // comparison then fails, and Connect ends the upload as failed
                                // with an unknown registration type.
                                m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
                                m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);

                                // Lets OnDeviceDiscovered follow the device's port and
                                // registration type while it restarts, for example when it moves
                                // to the update service during the upload.
                                m_firmwareUploadManager.DeviceDiscovered += new EventHandler<DiscoveredDeviceEventArgs>(OnDeviceDiscovered);
                            }
                            // Idle always moves on to CheckParameters in the same step, so the
                            // first call only sets up subscriptions and state.
                            m_bootloaderRetryCount = 0;
                            m_uploadState = UploadState.CheckParameters;
                        }
                        break;

                    case UploadState.CheckParameters:
                        {
                            CheckParameters();
                        }
                        break;

                    case UploadState.Connecting:
                        {
                            Connect();
                        }
                        break;

                    case UploadState.Starting:
                        {
                            Start();
                        }
                        break;

                    case UploadState.WaitingForDisconnect:
                        {
                            WaitForDisconnect();
                        }
                        break;

                    case UploadState.WaitingForReconnect:
                        {
                            WaitForReconnect();
                        }
                        break;

                    case UploadState.SendingData:
                        {
                            SendData();
                        }
                        break;

                    case UploadState.VerifyingData:
                        {
                            VerifyData();
                        }
                        break;

                    case UploadState.Resetting:
                        {
                            Reset();
                        }
                        break;

                    case UploadState.WaitingForResetFinished:
                        {
                            WaitForResetFinished();
                        }
                        break;

                    case UploadState.Finished:
                        {
                            // Removing a newly built delegate works because delegates compare
                            // equal by target and method. This undoes the Idle subscriptions
                            // before the final status is raised.
                            OcpCommandHandlerController.Instance.ConnectionLost -= new EventHandler<Ixdalin.CAP.OCP.ConnectionLostEventArgs>(OnOcpConnectionLost);
                            OcaCommandHandlerController.Instance.ConnectionLost -= new EventHandler<Oca.Ocf.ConnectionLostEventArgs>(OnOcaConnectionLost);
                            if (null != m_firmwareUploadManager)
                            {
                                m_firmwareUploadManager.DeviceDiscovered -= new EventHandler<DiscoveredDeviceEventArgs>(OnDeviceDiscovered);
                            }
                            // Finish raises UploadStatus synchronously, so subscribers run on the
                            // thread that called this step.
                            Finish();
                            bMoreSteps = false; // no more upload steps
                        }
                        break;
                }
                return bMoreSteps;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Must be called before the first step, because the Idle case reads the manager and
        /// subscribes to its DeviceDiscovered event. Unlike the other public members, it does not
        /// check for disposal.
        /// </summary>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }
        #endregion

        #region Protected member
        /// <summary>
        /// Releases the managed and unmanaged resources used by this instance of the <see cref="HostProcessorUploader"/> class.
        /// </summary>
        /// <param name="disposing"><c>True</c> if the managed resources should be disposed, <c>false</c> otherwise.</param>
        protected override void Dispose(bool disposing)
        {
            // Only the four proxies are released. The references are nulled even when called from
            // a finalizer, and base.Dispose runs in finally so the disposed flag is set even if a
            // proxy's Dispose throws.
            try
            {
                if (!Disposed)
                {
                    if (disposing)
                    {
                        if (null != m_ocpDeviceManagerProxy)
                        {
                            m_ocpDeviceManagerProxy.Dispose();
                        }
                        if (null != m_ocpFirmwareManagerProxy)
                        {
                            m_ocpFirmwareManagerProxy.Dispose();
                        }
                        if (null != m_ocaDeviceManagerProxy)
                        {
                            m_ocaDeviceManagerProxy.Dispose();
                        }
                        if (null != m_ocaFirmwareManagerProxy)
                        {
                            m_ocaFirmwareManagerProxy.Dispose();
                        }
                    }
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
        #endregion

        #region Private methodes

        /// <summary>
        /// Only the image is validated: null or zero-length data ends the upload as failed without
        /// any connection attempt. Host, port and CRC are not examined here.
        /// </summary>
        private void CheckParameters()
        {
            bool bContinue = true;
            if (null == m_data || 0 == m_data.Length)
            {
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}",
                    HostOrIpAddress,
                    Port,
                    (OmneoComponent)ComponentType);
                bContinue = false;
            }
            if (bContinue)
            {
                // all parameters are correct so send update event
                NotifyUploadStatus(FirmwareUploadStatus.Preparing);

                // nest parameter are correct so continue with next step
                m_uploadState = UploadState.Connecting;
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Runs once per step until it either gets a session and moves to Starting, or the
        /// 120-second window from its first call runs out. A failed attempt leaves the state at
        /// Connecting, so the next step simply tries again.
        /// </summary>
        private void Connect()
        {
            if (DateTime.MinValue == m_startInitialConnectTime)
            {
                m_startInitialConnectTime = DateTime.Now;
            }

            // Elapsed time is measured against the first call, so the slowness of individual
            // connect attempts counts toward the two-minute window.
            DateTime actTime = DateTime.Now;

            // connect
            if (actTime - m_startInitialConnectTime <= TimeSpan.FromMilliseconds(INITIAL_CONNECT_TIME_OUT))
            {
                // The format string glues " secure" or "n insecure" onto "a", producing "a secure"
                // or "an insecure".
                OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}",
                    (Secure ? " secure" : "n insecure"),
                    HostOrIpAddress,
                    Port);

                // Both OCP registration types, normal and update, connect the same way. They are
                // compared case-insensitively here, unlike the == test in Reset.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // The browser is whatever the manager returns for this registration type and
                    // domain, cast with as. A different type becomes null and is passed on as
                    // null.
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }

                    // make sure we are not still connected
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})",
                            HostOrIpAddress,
                            Port,
                            m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
                    // On an invalid session the state stays Connecting with no port check, unlike
                    // the OCA branch, so the same host and port are retried on the next step.
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3})",
                            HostOrIpAddress,
                            Port,
                            Secure,
                            m_ocpSessionID);

                        m_uploadState = UploadState.Starting;
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                         FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // Cleared first so that a failed connect leaves the field at the invalid
                    // value, which WaitForDisconnect treats as "not connected".
                    m_ocaSessionID = OcaSessionID.Invalid;
                    OmneoServiceBrowser serviceBrowser = null;
                    // Used when no manager is set. Otherwise the manager's PSK identity replaces
                    // it, for use with a secure OCA connection.
                    string pskIdentity = OmneoHostInterface.DefaultPskIdentity;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                        pskIdentity = m_firmwareUploadManager.PskIdentity;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }

                    // The host string is passed twice, as the address and as a second name
                    // argument. Port goes through ushort, so a Port above 65535 or below 0 wraps
                    // in the unchecked conversion.
                    OcaConnectParameters ocaConnectParameters = new Ocp1ConnectParameters(
                        new OcaString(HostOrIpAddress),
                        (OcaUint16)(ushort)Port,
                        SocketNetworkProtocolType.TCP, // this doesn't seem to be used by the OCP1 connector, use TCP as default
                        serviceBrowser,
                        new OcaString(HostOrIpAddress),
                        (OcaBoolean)Secure,
                        new OcaString(pskIdentity));

                    // The network argument is a fixed helper constant, and the returned
                    // OcaSessionID is compared against OcaSessionID.Invalid to detect failure.
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocaConnectParameters);
                    if (OcaSessionID.Invalid != m_ocaSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3})",
                            HostOrIpAddress,
                            Port,
                            Secure,
                            m_ocaSessionID);

                        m_uploadState = UploadState.Starting;
                    }
                    else
                    {
                        if (null != m_firmwareUploadManager)
                        {
                            // After a failed OCA connect, the port the manager knows for this host
                            // replaces Port, so the next step's attempt uses a port the device may
                            // have moved to.
                            ushort devicePort = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            if (devicePort != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, devicePort);
                                Port = devicePort;
                            }
                        }
                    }
                }
                else
                {
                    // Reached on every step where the registration type matches neither protocol,
                    // which includes the null type that results when no manager is set.
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Unknown registration type {0} during Connect on {1}:{2}",
                            m_registrationType,
                            HostOrIpAddress,
                            Port);
                }
            }
            else
            {
                // Reached once more than INITIAL_CONNECT_TIME_OUT has passed since the first
                // Connect call without a valid session.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Could not connect to upload {0} on {1}:{2}", (OmneoComponent)(UInt16)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Asks the connected device to enter image-update mode. On acceptance it drops the proxies
        /// and waits for the device to disconnect and come back. On refusal it checks whether the
        /// device is already ready, which lets it skip straight to sending. Any other case is a
        /// failure that still goes through Resetting.
        /// </summary>
        private void Start()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // Proxies are created on every Start, bound to the session opened by Connect.
                m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(m_ocpSessionID, false);
                m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(m_ocpSessionID, false);

                OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}, secure {3}",
                    (OmneoComponent)(UInt16)ComponentType,
                    HostOrIpAddress,
                    Port,
                    Secure);

                // start upload
                OcpStatus retValStart = m_ocpFirmwareManagerProxy.BeginHostProcessorImageUpdate();

                // Besides OK, the BadSense and NotReady codes count as accepted. So does
                // Disconnected once the session is already gone, because entering update mode may
                // drop the connection before the reply arrives.
                if ((OcpStatus.OK == retValStart) ||
                    (OcpStatus.BadSense == retValStart) ||
                    (OcpStatus.NotReady == retValStart) ||
                    ((OcpStatus.Disconnected == retValStart) &&
                    (false == OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))))
                {
                    // release the OCP proxies so they could be established after reconnecting
                    m_ocpDeviceManagerProxy.Dispose();
                    // Nulling after Dispose matters because Reset and Dispose test for null, and
                    // WaitForReconnect builds a new firmware proxy on the new session.
                    m_ocpDeviceManagerProxy = null;

                    m_ocpFirmwareManagerProxy.Dispose();
                    m_ocpFirmwareManagerProxy = null;

                    // start successful so disconnect from device
                    m_uploadState = UploadState.WaitingForDisconnect;
                }
                else
                {
                    // starting upload failed
                    OcfHostInterface.LogInfo("Getting device state of {0}:{1} because BeginHostProcessorImageUpdate returned {2}",
                        HostOrIpAddress,
                        Port,
                        retValStart);

                    OcpDeviceState deviceState;
                    // The device manager proxy is still alive on this path, because it is disposed
                    // only on the accepted path above.
                    OcpStatus retValGetState = m_ocpDeviceManagerProxy.GetState(out deviceState);

                    // A device that already reports ReadyForHostProcessorUpdate without the
                    // Emergency flag skips the disconnect and reconnect wait and keeps the current
                    // session and proxies for sending.
                    if ((OcpStatus.OK == retValGetState) &&
                        (deviceState.HasFlag(OcpDeviceState.ReadyForHostProcessorUpdate)) &&
                        (!deviceState.HasFlag(OcpDeviceState.Emergency)))
                    {
                        m_uploadState = UploadState.SendingData;
                    }
                    else
                    {
                        // The failure is recorded before moving to Resetting. Reset still runs to
                        // close sessions and proxies, and Finish later reports Failed.
                        m_bFailed = true;
                        m_uploadState = UploadState.Resetting;
                        OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3} and state {4}",
                            (OmneoComponent)(UInt16)ComponentType,
                            HostOrIpAddress,
                            Port,
                            retValGetState,
                            deviceState);
                    }
                }
            }
            else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                 FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // OCA proxies are created on the session from Connect, and both are disposed again
                // below once the update begins.
                m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);
                m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(m_ocaSessionID);

                OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}",
                    (OmneoComponent)(UInt16)ComponentType,
                    HostOrIpAddress,
                    Port);

                // check if ARNI was detected which is slower than Prologix on reset
                OcaModelGUID deviceModelGuid;
                // Only a successful model query can set the flag. If GetModelGUID fails,
                // m_bArniDetected keeps its previous value, false on a new instance, and the
                // normal reset window applies.
                if (OcaStatus.OK == m_ocaDeviceManagerProxy.GetModelGUID(out deviceModelGuid))
                {
                    // Comparison is by value against GUIDs built from two model IDs. A match
                    // selects RESET_TIME_OUT_ARNI for WaitForResetFinished.
                    m_bArniDetected = ((deviceModelGuid).Equals(OmneoModel.CreateIxdalinModelGUID(OmneoModel.ArniDeviceCentosG2ModelId)) ||
                                       (deviceModelGuid).Equals(OmneoModel.CreateIxdalinModelGUID(OmneoModel.ArniDeviceCentosG1ModelId)));
                }
                // start upload
                OcaStatus retValStart = m_ocaFirmwareManagerProxy.BeginActiveImageUpdate((OcaComponent)(int)(UInt16)ComponentType);

                // For OCA, OK, Busy and Disconnected all count as the update having started.
                // Unlike the OCP branch, Disconnected does not need the session to be invalid.
                if ((OcaStatus.OK == retValStart) ||
                    (OcaStatus.Busy == retValStart) ||
                    (OcaStatus.Disconnected == retValStart))
                {
                    // release the OCA proxies so they could be established after reconnecting
                    m_ocaDeviceManagerProxy.Dispose();
                    m_ocaDeviceManagerProxy = null;

                    m_ocaFirmwareManagerProxy.Dispose();
                    m_ocaFirmwareManagerProxy = null;

                    // start successful so disconnect from device
                    m_uploadState = UploadState.WaitingForDisconnect;
                }
                else
                {
                    // starting upload failed
                    OcfHostInterface.LogInfo("Getting device state of {0}:{1}. Start request return code {3}",
                        (OmneoComponent)(UInt16)ComponentType,
                        HostOrIpAddress,
                        Port,
                        retValStart);

                    // Uses the device manager proxy that is still held on this refusal path.
                    OcaDeviceState deviceState;
                    OcaStatus retValGetState = m_ocaDeviceManagerProxy.GetState(out deviceState);

                    // The ready test uses the host-processor flag from OcaDeviceState. Sending
                    // data would then fall under SendData's unexpected-registration-type branch
                    // unless the registration type has changed by then.
                    if ((OcaStatus.OK == retValGetState) &&
                        (deviceState.HasFlag(OcaDeviceState.ReadyForHostProcessorUpdate)) &&
                        (!deviceState.HasFlag(OcaDeviceState.Emergency)))
                    {
                        m_uploadState = UploadState.SendingData;
                    }
                    else
                    {
                        // The failure flag stays set through Reset, whose non-OCP branch also
                        // leads to Finished.
                        m_bFailed = true;
                        m_uploadState = UploadState.Resetting;
                        OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3} and state {4}",
                            (OmneoComponent)(UInt16)ComponentType,
                            HostOrIpAddress,
                            Port,
                            retValGetState,
                            deviceState);
                    }
                }
            }
            else
            {
                // An unknown registration type skips Resetting, so no end-of-update request is
                // sent.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unknown registration type {0} during Start on {1}:{2}",
                        m_registrationType,
                        HostOrIpAddress,
                        Port);
            }
        }

        /// <summary>
        /// Gives the device up to DISCONNECT_TIME_OUT to drop its sessions by itself after the
        /// update request. The sessions are reported as lost through the connection-lost handlers.
        /// </summary>
        private void WaitForDisconnect()
        {
            // set start time if it is not set
            if (DateTime.MinValue == m_startDisconnectTime)
            {
                // This timer is never set back to MinValue, so the wait applies only the first
                // time the state is entered in an upload. Any later entry would pass straight
                // through on the elapsed time.
                m_startDisconnectTime = DateTime.Now;
            }

            DateTime actTime = DateTime.Now;

            // Moves on either when both session fields hold their invalid values, which means the
            // handlers saw the device drop, or when the timeout has passed.
            if ((actTime - m_startDisconnectTime > TimeSpan.FromMilliseconds(DISCONNECT_TIME_OUT)) ||
                ((SessionID.INVALID == m_ocpSessionID) && (OcaSessionID.Invalid == m_ocaSessionID)))
            {
                // On timeout, any session still open is closed here so that WaitForReconnect
                // starts without a connection.
                m_uploadState = UploadState.WaitingForReconnect;
                if ((SessionID.INVALID != m_ocpSessionID) || (OcaSessionID.Invalid != m_ocaSessionID))
                {
                    // The seconds figure uses integer division, so the default 30000 ms prints as
                    // 30.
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
        /// Reopens the OCP connection after the device has switched into update mode. For OCA
        /// registration types it only polls until OnDeviceDiscovered reports the new registration
        /// type. Exhausting RECONNECT_TIME_OUT sends the upload to Resetting as failed.
        /// </summary>
        private void WaitForReconnect()
        {
            // set start time if it is not set
            if (DateTime.MinValue == m_startReconnectTime)
            {
                // Retries from SendData set this back to MinValue, so each retry gets its own full
                // reconnect window.
                m_startReconnectTime = DateTime.Now;
            }

            DateTime actTime = DateTime.Now;

            // connect
            if (actTime - m_startReconnectTime <= TimeSpan.FromMilliseconds(RECONNECT_TIME_OUT))
            {
                // Once the device advertises either OCP type, here mostly the update type, a
                // session is opened on the possibly updated host port.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }

                    // make sure we are not still connected
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                    // A failed attempt leaves the state unchanged, so the next step tries again
                    // within the window.
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Reconnected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        // Only the firmware proxy is rebuilt on the new session, because sending
                        // and verifying use just that one.
                        if (null != m_ocpFirmwareManagerProxy)
                        {
                            m_ocpFirmwareManagerProxy.Dispose();
                        }
                        m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(m_ocpSessionID, false);
                        // Packet numbering and the byte offset were reset by the retry paths. On
                        // the first entry they are still at their initial zeros, so sending starts
                        // at packet 1, offset 0.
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
                    //wait for boot type
                    OcfHostInterface.LogInfo("Wait for the registration type to change to bootloader (current {0}) during WaitForReconnect on {1}:{2}",
                            m_registrationType, HostOrIpAddress, Port);
                    // The step blocks the calling thread for 500 ms while the registration type is
                    // still OCA. It continues only after OnDeviceDiscovered changes the type, or
                    // the reconnect window runs out.
                    Thread.Sleep(500);
                }
                else
                {
                    // The reconnect window is not checked further for an unknown type. The upload
                    // ends immediately without passing through Resetting.
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Unexpected registration type {0} during WaitForReconnect on {1}:{2}",
                            m_registrationType, HostOrIpAddress, Port);
                }
            }
            else
            {
                // When the window runs out, the upload is marked failed but still passes through
                // Reset so that proxies and sessions are released.
                m_bFailed = true;
                m_uploadState = UploadState.Resetting;
                OcfHostInterface.LogError("Could not reconnect to upload {0} on {1}:{2}", (OmneoComponent)(UInt16)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Sends the image one packet at a time and uses two steps per packet. When no command is
        /// outstanding it starts an asynchronous add-data command. On later steps it polls for that
        /// command's response handle and completes it, advancing the offset. A timeout, a lost
        /// session or a rejected send restarts the whole image from packet 1 after a reconnect,
        /// until MAX_BOOTLOADER_RETRY is used up.
        /// </summary>
        private void SendData()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // A connection-lost event between steps clears the session. The device is then
                // waited for again instead of being written to.
                if (SessionID.INVALID == m_ocpSessionID)
                {
                    OcfHostInterface.LogError("Connection lost during SendData packet {0} for {1} to {2}:{3}",
                        m_packetNumber,
                        (OmneoComponent)(UInt16)ComponentType,
                        HostOrIpAddress,
                        Port);
                    //retry at bootloader retry

                    if (HostProcessorUploader.MAX_BOOTLOADER_RETRY > m_bootloaderRetryCount)
                    {
                        // Example with the count at 2: it logs 2, becomes 3, and the whole image
                        // will be resent from packet 1 once WaitingForReconnect succeeds.
                        OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                        m_bootloaderRetryCount++;
                        // Progress already reported is not lowered. Only the internal offset and
                        // packet number go back to zero.
                        m_packetNumber = 0;
                        m_bytesSent = 0;
                        m_startReconnectTime = DateTime.MinValue;
                        m_uploadState = UploadState.WaitingForReconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}",
                            (OmneoComponent)(UInt16)ComponentType,
                            HostOrIpAddress,
                            Port);

                        m_bFailed = true;
                        m_uploadState = UploadState.Resetting;
                    }
                }
                else
                {
                    // m_bFailed stays set once a failure is recorded, so no new packet is started
                    // after one.
                    if (!m_bFailed)
                    {
                        // A MinValue start time means no add-data command is in flight. Its stamp
                        // both starts the 30-second timeout and keeps the next step from sending
                        // another packet.
                        if (DateTime.MinValue == m_startCommandTime)
                        {
                            //start add data
                            OcpCommandHandlerController.Instance.ResponseReceived += new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                            m_startCommandTime = DateTime.Now;

                            // Remaining bytes, capped at 1024. With 2500 bytes and 2048 already
                            // sent, this gives 452.
                            m_bytesToSend = (uint)(m_data.Length - m_bytesSent);
                            if (HostProcessorUploader.MAX_NUMBER_OF_BYTES_PER_PACKET < m_bytesToSend)
                            {
                                m_bytesToSend = HostProcessorUploader.MAX_NUMBER_OF_BYTES_PER_PACKET;
                            }

                            // A new array per packet holds exactly the payload, taken from the
                            // current offset m_bytesSent.
                            byte[] data = new byte[m_bytesToSend];
                            Array.Copy(m_data, m_bytesSent, data, 0, (int)m_bytesToSend);

                            m_packetNumber++;
                            // m_commandHandle receives the handle that the response handler will
                            // later report, and the polling block below waits for that value.
                            bool bRet = m_ocpFirmwareManagerProxy.BeginAddHostProcessorImageData(m_packetNumber, data, out m_commandHandle, IntPtr.Zero);
                            if (!bRet)
                            {
                                //sending packet failed, retry at bootloader retry or go to resetting
                                OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                                // The cleared start time lets the next pass start a fresh packet
                                // after the reconnect.
                                m_startCommandTime = DateTime.MinValue;
                                if (HostProcessorUploader.MAX_BOOTLOADER_RETRY > m_bootloaderRetryCount)
                                {
                                    OcfHostInterface.LogWarning("SendData: Sending packet {0} to {1}:{2} failed, retry count {3}", m_packetNumber, HostOrIpAddress, Port, m_bootloaderRetryCount);
                                    // The session is closed here because the send failed while the
                                    // session was still valid, so WaitForReconnect opens a new
                                    // one.
                                    OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                                    m_ocpSessionID = SessionID.INVALID;
                                    m_bootloaderRetryCount++;
                                    //retry at bootloader retry
                                    m_packetNumber = 0;
                                    m_bytesSent = 0;
                                    m_startReconnectTime = DateTime.MinValue;
                                    m_uploadState = UploadState.WaitingForReconnect;
                                }
                                else
                                {
                                    OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}",
                                        (OmneoComponent)(UInt16)ComponentType,
                                        HostOrIpAddress,
                                        Port);

                                    m_bFailed = true;
                                    m_uploadState = UploadState.Resetting;
                                }
                            }
                        }
                    }
                }
                // This is skipped when a failure or a retry was flagged in this same step, so the
                // state set above is not overwritten.
                if (!m_bFailed && (UploadState.SendingData == m_uploadState))
                {
                    // Polling block: it runs in the same step as a new send and in every later
                    // step while the command is outstanding.
                    DateTime actTime = DateTime.Now;
                    // A session dropped by the connection-lost handler fails this check and leads
                    // to the lost-session branch.
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                    {
                        // The timeout is measured from when this packet's command began. A packet
                        // whose reply arrives after 30 seconds is treated as lost.
                        if (actTime - m_startCommandTime <= TimeSpan.FromMilliseconds(ADD_DATA_TIME_OUT))
                        {
                            // wait for end of packet transfer
                            Monitor.Enter(m_receivedResponses);
                            // Only the awaited handle ends the wait. Other handles in the list
                            // stay there until this one arrives.
                            if (m_receivedResponses.Contains(m_commandHandle))
                            {
                                // cleanup received commandHandle
                                m_receivedResponses.Clear();
                                // The lock is released before the End call so the response handler
                                // is not blocked while the proxy completes the command.
                                Monitor.Exit(m_receivedResponses);

                                // The result of the asynchronous add-data command is collected
                                // with the same handle that its Begin call returned.
                                OcpStatus retVal = m_ocpFirmwareManagerProxy.EndAddHostProcessorImageData(m_commandHandle);
                                if (OcpStatus.OK == retVal)
                                {
                                    // The offset advances only on OK, so the next step copies the
                                    // following slice.
                                    m_bytesSent += (int)m_bytesToSend;
                                    // calculate progress
                                    NotifyUploadProgress(ProgressCalculator.CalculateProgress(0.0, HostProcessorUploader.DATA_TRANSPORT_PROGRESS_PART, (long)m_bytesSent, (long)m_data.Length));
                                    // Exact equality ends the transfer. For 2500 bytes the offsets
                                    // run 1024, 2048 and 2500, and after the third packet
                                    // verification starts.
                                    if (m_bytesSent == m_data.Length)
                                    {
                                        m_uploadState = UploadState.VerifyingData;
                                    }
                                }
                                else
                                {
                                    // A device rejecting a packet is not retried. The upload goes
                                    // to Resetting as failed.
                                    m_bFailed = true;
                                    m_uploadState = UploadState.Resetting;
                                    OcfHostInterface.LogError("Could not send packet {0} for {1} to {2}:{3}. Result = {4}",
                                        m_packetNumber,
                                        (OmneoComponent)(UInt16)ComponentType,
                                        HostOrIpAddress,
                                        Port,
                                        retVal);
                                }
                                // Unsubscribing and clearing the start time after every completed
                                // packet makes the next step begin the following packet with a
                                // fresh subscription.
                                OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                                m_startCommandTime = DateTime.MinValue;
                            }
                            else
                            {
                                // No matching response yet, so the lock is released and the same
                                // command is checked again on the next step.
                                Monitor.Exit(m_receivedResponses);
                            }
                        }
                        else
                        {
                            // timed out
                            OcfHostInterface.LogWarning("Timed out sending packet {0} for {1} to {2}:{3}, session invalid",
                                m_packetNumber,
                                (OmneoComponent)(UInt16)ComponentType,
                                HostOrIpAddress,
                                Port);

                            // The subscription is removed before disconnecting, because the next
                            // packet attempt subscribes again.
                            OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                            // A failed disconnect is only logged. The session field is set to
                            // invalid regardless.
                            if (!OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID))
                            {
                                OcfHostInterface.LogInfo("Unable to disconnect from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                            }
                            m_ocpSessionID = SessionID.INVALID;
                            m_startCommandTime = DateTime.MinValue;

                            // Example: a timeout on packet 3 with the count at 4 uses the fifth
                            // and last retry. Another failure after that marks the upload failed
                            // and goes to Resetting.
                            if (HostProcessorUploader.MAX_BOOTLOADER_RETRY > m_bootloaderRetryCount)
                            {
                                OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for device {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                                m_bootloaderRetryCount++;
                                //retry at bootloader retry
                                m_packetNumber = 0;
                                m_bytesSent = 0;
                                m_startReconnectTime = DateTime.MinValue;
                                m_uploadState = UploadState.WaitingForReconnect;
                            }
                            else
                            {
                                OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}",
                                    (OmneoComponent)(UInt16)ComponentType,
                                    HostOrIpAddress,
                                    Port);

                                m_bFailed = true;
                                m_uploadState = UploadState.Resetting;
                            }
                        }
                    }
                    else
                    {
                        // session lost
                        OcfHostInterface.LogWarning("Failed to send packet {0} for {1} to {2}:{3}, session invalid",
                            m_packetNumber,
                            (OmneoComponent)(UInt16)ComponentType,
                            HostOrIpAddress,
                            Port);

                        // Same recovery as the timeout branch, for a session the controller no
                        // longer considers valid.
                        OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                        if (!OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID))
                        {
                            OcfHostInterface.LogInfo("Unable to disconnect from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        }
                        m_ocpSessionID = SessionID.INVALID;
                        m_startCommandTime = DateTime.MinValue;

                        if (HostProcessorUploader.MAX_BOOTLOADER_RETRY > m_bootloaderRetryCount)
                        {
                            OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for device {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                            m_bootloaderRetryCount++;
                            //retry at bootloader retry
                            m_packetNumber = 0;
                            m_bytesSent = 0;
                            m_startReconnectTime = DateTime.MinValue;
                            m_uploadState = UploadState.WaitingForReconnect;
                        }
                        else
                        {
                            OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}",
                                (OmneoComponent)(UInt16)ComponentType,
                                HostOrIpAddress,
                                Port);

                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                        }
                    }
                }
            }
            else
            {
                // Reached while the registration type is an OCA type or has been changed to an
                // unknown one. The upload ends without going through Reset.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unexpected registration type {0} during SendData on {1}:{2}",
                        m_registrationType,
                        HostOrIpAddress,
                        Port);
            }
        }

        /// <summary>
        /// Asks the device, through the OCP firmware proxy, to verify the received image against
        /// m_crc. It uses the same begin, poll and end pattern and timeout as SendData. Every
        /// outcome on the OCP path leads to Resetting, and only a non-OK result, a timeout or a
        /// lost session also marks the upload failed.
        /// </summary>
        private void VerifyData()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // As in SendData, a MinValue start time means the verify command has not been
                // started, so it is sent only once.
                if (DateTime.MinValue == m_startCommandTime)
                {
                    // start verify
                    OcpCommandHandlerController.Instance.ResponseReceived += new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                    m_startCommandTime = DateTime.Now;

                    OcfHostInterface.LogInfo("Verifying {0} image on {1}:{2}",
                        (OmneoComponent)(UInt16)ComponentType,
                        HostOrIpAddress,
                        Port);
                    // The CRC is passed unchanged. Its handle goes into m_commandHandle for the
                    // polling code below.
                    bool retVal = m_ocpFirmwareManagerProxy.BeginVerifyHostProcessorImage(m_crc, out m_commandHandle, IntPtr.Zero);
                    if (!retVal)
                    {
                        // A rejected Begin moves straight to Resetting. The m_bFailed check below
                        // then skips polling in this same step.
                        m_bFailed = true;
                        OcfHostInterface.LogError("Begin verification of {0} on {1}:{2} failed.",
                            (OmneoComponent)(UInt16)ComponentType,
                            HostOrIpAddress,
                            Port);
                        OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                        m_startCommandTime = DateTime.MinValue;
                        m_uploadState = UploadState.Resetting;
                    }
                }
                if (!m_bFailed)
                {
                    DateTime actTime = DateTime.Now;
                    // wait 30s for verification result
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                    {
                        // The same 30-second limit as for packets applies to the verification,
                        // counted from the Begin call.
                        if (actTime - m_startCommandTime <= TimeSpan.FromMilliseconds(ADD_DATA_TIME_OUT))
                        {
                            // wait for end of verification
                            Monitor.Enter(m_receivedResponses);
                            // All recorded handles are dropped together once the verify handle is
                            // seen.
                            if (m_receivedResponses.Contains(m_commandHandle))
                            {
                                // cleanup received commandHandle
                                m_receivedResponses.Clear();
                                Monitor.Exit(m_receivedResponses);

                                // verification finished
                                OcpStatus retVal = m_ocpFirmwareManagerProxy.EndVerifyHostProcessorImage(m_commandHandle);
                                // A failed verification still goes to Resetting. The flag makes
                                // Finish report Failed while the device is still told to end the
                                // update.
                                if (OcpStatus.OK != retVal)
                                {
                                    OcfHostInterface.LogError("Verification of {0} on {1}:{2} failed. Result = {3}",
                                        (OmneoComponent)(UInt16)ComponentType,
                                        HostOrIpAddress,
                                        Port,
                                        retVal);
                                    m_bFailed = true;
                                }
                                else
                                {
                                    OcfHostInterface.LogInfo("Verified {0} on {1}:{2}.",
                                        (OmneoComponent)(UInt16)ComponentType,
                                        HostOrIpAddress,
                                        Port);
                                }
                                // Both outcomes end the update the same way. Only m_bFailed
                                // records whether verification passed.
                                m_uploadState = UploadState.Resetting;

                                OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                                m_startCommandTime = DateTime.MinValue;
                            }
                            else
                            {
                                Monitor.Exit(m_receivedResponses);
                            }
                        }
                        else
                        {
                            // Timeout and lost session are handled alike: unsubscribe, clear the
                            // start time, mark failed and go to Resetting.
                            OcfHostInterface.LogError("Timeout verification of {0} on {1}:{2} failed.",
                                (OmneoComponent)(UInt16)ComponentType,
                                HostOrIpAddress,
                                Port);
                            m_uploadState = UploadState.Resetting;
                            OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                            m_startCommandTime = DateTime.MinValue;
                            m_bFailed = true;
                        }
                    }
                    else
                    {
                        OcfHostInterface.LogError("Timeout verification of {0} on {1}:{2} failed.",
                            (OmneoComponent)(UInt16)ComponentType,
                            HostOrIpAddress,
                            Port);
                        m_uploadState = UploadState.Resetting;
                        OcpCommandHandlerController.Instance.ResponseReceived -= new EventHandler<ResponseReceivedEventArgs>(OnResponseReceived);
                        m_startCommandTime = DateTime.MinValue;
                        m_bFailed = true;
                    }
                }
            }
            else
            {
                // Reached when the registration type is no longer an OCP type. If verification was
                // never started it counts as a failure and goes to Resetting.
                if (DateTime.MinValue == m_startCommandTime)
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                }
                else
                {
                    // If a verify command was already outstanding, the change of registration type
                    // is taken to mean the device has moved on. The upload skips Reset and waits
                    // for the restart without being marked failed.
                    m_uploadState = UploadState.WaitingForResetFinished;
                }
                m_startCommandTime = DateTime.MinValue;

                OcfHostInterface.LogWarning("Unexpected registration type {0} during VerifyData on {1}:{2}",
                        m_registrationType,
                        HostOrIpAddress,
                        Port);
            }
        }

        /// <summary>
        /// Ends the update on the device if an OCP firmware proxy exists, then tears down every
        /// proxy and session of both protocols. Only an OCP registration type leads on to the
        /// restart wait. Any other type ends the upload as failed.
        /// </summary>
        private void Reset()
        {
            if (null != m_ocpFirmwareManagerProxy)
            {
                OcfHostInterface.LogInfo("Resetting device on {0}:{1}", HostOrIpAddress, Port);
                // The return value is not examined. This call is the only request that ends the
                // update, and it is skipped when no OCP firmware proxy is held, as on the OCA
                // refusal path.
                m_ocpFirmwareManagerProxy.EndHostProcessorImageUpdate();
            }

            // Disposal follows the end-update request, which needs the proxy.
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
            // Sessions are closed so the device can restart, and WaitForResetFinished starts from
            // no connection.
            if (SessionID.INVALID != m_ocpSessionID)
            {
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }

            // OCA proxies and session are cleared too, since Reset can be reached from either
            // protocol's Start.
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

            // A failure recorded earlier does not change the route: the restart is still awaited,
            // and m_bFailed keeps the final result as Failed.
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                m_uploadState = UploadState.WaitingForResetFinished;

                // This test uses ==, an ordinal case-sensitive comparison, unlike the
                // OrdinalIgnoreCase checks elsewhere. A type that differs only in letter case
                // skips this reconfirm.
                if ((null != m_firmwareUploadManager) && (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT == m_registrationType))
                {
                    // reconfirm the update service of the device
                    m_firmwareUploadManager.ReconfirmService(HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT, m_domainName);
                }
            }
            else
            {
                // A non-OCP type here means the device's registration moved to OCA or to something
                // unknown. The upload ends without a restart check.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unknown registration type {0} during Reset on {1}:{2}",
                    m_registrationType,
                    HostOrIpAddress,
                    Port);
            }
        }

        /// <summary>
        /// Polls the device after the reset until it comes back in a state that counts as started,
        /// the registration type shows a failure, or the reset window runs out. Each step reports
        /// progress in the last 20 percent and, for OCP or OCA types, makes one connect attempt.
        /// For the OCP update type it reconfirms the service so that discovery reports the device's
        /// new registration type.
        /// </summary>
        private void WaitForResetFinished()
        {
            // set start time if it is not set
            if (DateTime.MinValue == m_startResetTime)
            {
                // The timer is set once per upload and never reset, so the window and the
                // reconfirm delay both count from the first step in this state.
                m_startResetTime = DateTime.Now;
            }

            DateTime actTime = DateTime.Now;

            // connect
            double resetElapsedTimeInMs = (actTime - m_startResetTime).TotalMilliseconds;

            // Window selection example: with m_bArniDetected set, a check at 150 000 ms elapsed is
            // within the 300 000 ms limit. Without the flag it is past the default 120 000 ms, and
            // the else branch fails the upload.
            if (m_bArniDetected ? resetElapsedTimeInMs <= HostProcessorUploader.RESET_TIME_OUT_ARNI :
                                  resetElapsedTimeInMs <= HostProcessorUploader.RESET_TIME_OUT)
            {
                // The same timeout chosen for the window is used as the time span for progress,
                // which starts from the 80 reached by data transfer and covers the remaining 20.
                NotifyUploadProgress(ProgressCalculator.CalculateAsymptoticProgress(DATA_TRANSPORT_PROGRESS_PART, 20.0, resetElapsedTimeInMs,
                    m_bArniDetected ? HostProcessorUploader.RESET_TIME_OUT_ARNI : HostProcessorUploader.RESET_TIME_OUT));

                // Only the plain OCP type reconnects here. The update type has its own branch
                // further down, because the device is expected to leave it.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}",
                            Secure ? "secure" : "insecure",
                            HostOrIpAddress,
                            Port);

                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }
                    // make sure we were not still connected
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})",
                                HostOrIpAddress,
                                Port,
                                m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                    // A failed connect is not logged or counted. The state stays the same and the
                    // next step tries again.
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})",
                                HostOrIpAddress,
                                Port,
                                m_ocpSessionID);

                        // check connected device firmware state	
                        m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(m_ocpSessionID, false);
                        OcpDeviceState deviceState;
                        // A fresh device manager proxy is used for a single state query and then
                        // disposed in the same step.
                        OcpStatus retVal = m_ocpDeviceManagerProxy.GetState(out deviceState);

                        // InitInProgress or Idle counts as a correct restart and ends the upload.
                        // It succeeds only if nothing earlier set m_bFailed.
                        if ((OcpStatus.OK == retVal) &&
                            ((deviceState.HasFlag(OcpDeviceState.InitInProgress)) ||
                             (deviceState.HasFlag(OcpDeviceState.Idle))))
                        {
                            // device was restarted correctly
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                        }
                        else if (OcpStatus.NotReady != retVal)
                        {
                            // device did not start correctly
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}",
                                    HostOrIpAddress,
                                    Port,
                                    retVal,
                                    deviceState);
                        }
                        // Reached whatever the state result. A NotReady result leaves the state
                        // unchanged, so the session is closed and the query repeats on the next
                        // step.
                        m_ocpDeviceManagerProxy.Dispose();
                        m_ocpDeviceManagerProxy = null;

                        // The session is closed on every outcome, so each poll opens a fresh
                        // connection.
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                        FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}",
                            Secure ? "secure" : "insecure",
                            HostOrIpAddress,
                            Port);

                    OmneoServiceBrowser serviceBrowser = null;
                    string pskIdentity = OmneoHostInterface.DefaultPskIdentity;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                        pskIdentity = m_firmwareUploadManager.PskIdentity;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }

                    // Unlike Connect, this passes the m_secure field directly, which holds the
                    // same value as Secure.
                    OcaConnectParameters ocaConnectParameters = new Ocp1ConnectParameters(
                            new OcaString(HostOrIpAddress),
                            (OcaUint16)(ushort)Port,
                            SocketNetworkProtocolType.TCP, // this doesn't seem to be used by the OCP1 connector, use TCP as default
                            serviceBrowser,
                            new OcaString(HostOrIpAddress),
                            (OcaBoolean)m_secure,
                            new OcaString(pskIdentity));

                    // A failed connect leads to the port refresh in the else branch below, and the
                    // next step tries again.
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocaConnectParameters);
                    if (OcaSessionID.Invalid != m_ocaSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})",
                                HostOrIpAddress,
                                Port,
                                m_ocaSessionID);

                        // check connected device firmware state	
                        m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);
                        OcaDeviceState deviceState;
                        OcaStatus retVal = m_ocaDeviceManagerProxy.GetState(out deviceState);

                        // For OCA, InitInProgress, ReadyForUpload or UploadInProgress all count as
                        // a correct restart.
                        if ((OcaStatus.OK == retVal) &&
                            ((deviceState.HasFlag(OcaDeviceState.InitInProgress)) ||
                             (deviceState.HasFlag(OcaDeviceState.ReadyForUpload)) ||
                             (deviceState.HasFlag(OcaDeviceState.UploadInProgress))))
                        {
                            // device was restarted correctly
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                        }
                        else if (OcaStatus.Disconnected != retVal)
                        {
                            // device did not start correctly
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}",
                                    HostOrIpAddress,
                                    Port,
                                    retVal,
                                    deviceState);
                        }
                        // A Disconnected status falls through both tests, so it only ends this
                        // poll and waits for the next step.
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;

                        OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                        OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                        m_ocaSessionID = OcaSessionID.Invalid;
                    }
                    else
                    {
                        // Same port refresh as in Connect. The manager's current port for the host
                        // is used on the next attempt.
                        if (null != m_firmwareUploadManager)
                        {
                            ushort devicePort = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            if (devicePort != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, devicePort);
                                Port = devicePort;
                            }
                        }
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // Before RECONFIRM_TIME has passed, an update-type device is left alone. After
                    // that, each step with this type sends one more reconfirm.
                    if ((actTime - m_startResetTime).TotalMilliseconds > RECONFIRM_TIME)
                    {
                        // Example: counts 0, 1, 2 and 3 each send a reconfirm. On the step that
                        // finds the count at 4 the upload is marked failed.
                        if (MAX_WAIT_FOR_RECONNECT_RETRY >= m_waitForReconfirmSent)
                        {
                            OcfHostInterface.LogInfo("Reconfirm {0} {1} during WaitForResetFinished", HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT);
                            // Clearing the type sends the next steps to the empty-type wait below,
                            // until OnDeviceDiscovered reports whatever the device now advertises.
                            m_registrationType = String.Empty;
                            m_waitForReconfirmSent++;

                            if (null != m_firmwareUploadManager)
                            {
                                // reconfirm service as migth be required after device reset
                                m_firmwareUploadManager.ReconfirmService(HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT, m_domainName);
                            }
                        }
                        else
                        {
                            // The device kept the update registration type after four reconfirms,
                            // so it is taken as not having restarted correctly.
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly.",
                                HostOrIpAddress,
                                Port);
                        }
                    }
                }
                else
                {
                    // Empty means a reconfirm is pending. Nothing happens, and only the reset
                    // window limits how long this lasts.
                    if (String.IsNullOrEmpty(m_registrationType))
                    {
                        // need to wait for a new registration type
                    }
                    else if ("_dante-safe._udp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                    {
                        // device started in safe mode
                        m_bFailed = true;
                        // This literal registration type is the one case treated as a failed start
                        // by its name.
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Device on {0}:{1} did not start correctly.",
                            HostOrIpAddress,
                            Port);
                    }
                    else
                    {
                        // Any other registration type also ends the upload as failed.
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Unknown registration type {0} during WaitForResetFinished on {1}:{2}",
                            m_registrationType,
                            HostOrIpAddress,
                            Port);
                    }
                }
            }
            else
            {
                // The window is checked before any per-type handling, so even a pending reconfirm
                // ends here once the chosen timeout has passed.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Could not reconnect after upload {0} during WaitForResetFinished on {1}:{2}",
                    (OmneoComponent)(UInt16)ComponentType,
                    HostOrIpAddress,
                    Port);
            }
        }

        /// <summary>
        /// Runs only from the Finished state, after the events are unsubscribed. The final status
        /// is decided by m_bFailed alone.
        /// </summary>
        private void Finish()
        {
            // inform about result
            if (m_bFailed)
            {
                NotifyUploadStatus(FirmwareUploadStatus.Failed);
            }
            else
            {
                NotifyUploadStatus(FirmwareUploadStatus.Succeeded);
                // there might be no progress events before so make sure we are at 100% now
                NotifyUploadProgress(100.0);
            }
        }

        /// <summary>
        /// The null test skips raising when there are no subscribers. The event arguments carry the
        /// component, host and port at the time of the call, so a port changed during the upload is
        /// reported as changed.
        /// </summary>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            if (null != UploadStatus)
            {
                UploadStatus(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
            }
        }

        /// <summary>
        /// Raised synchronously from whichever step computed the value: 0–80 during sending, 80–100
        /// during the reset wait, and exactly 100 from Finish.
        /// </summary>
        private void NotifyUploadProgress(double progress)
        {
            if (null != UploadProgress)
            {
                UploadProgress(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
            }
        }

        /// <summary>
        /// Records every response handle reported by the controller while subscribed. The polling
        /// steps match it against m_commandHandle.
        /// </summary>
        private void OnResponseReceived(Object sender, ResponseReceivedEventArgs e)
        {
            lock (m_receivedResponses)
            {
                // Locks the same list object that SendData and VerifyData guard with
                // Monitor.Enter, so adding and clearing never overlap.
                m_receivedResponses.Add(e.Handle);
            }
        }

        /// <summary>
        /// Keeps Port and m_registrationType in step with service announcements for this device.
        /// This lets the state machine see the switch to the update registration type and the port
        /// that comes with it.
        /// </summary>
        private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            if (!Disposed)
            {
                if (e.Added)
                {
                    // Only announcements whose host name equals HostOrIpAddress, ignoring case,
                    // are applied. Removals and other devices are ignored.
                    if (e.HostName.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase))
                    {
                        // this is currently updating device
                        ushort devicePort = e.Port;
                        // While uploading securely, an advertised insecure port is replaced by the
                        // secure port constant, so the secure connection is not pointed at the
                        // insecure port.
                        if (OcpConstants.INSECURE_CONNECTION_PORT == devicePort && m_secure)
                        {
                            devicePort = OcpConstants.SECURE_CONNECTION_PORT;
                        }
                        // Writing through the Port property means the next connect attempt in any
                        // step uses the new port.
                        if (devicePort != Port)
                        {
                            OcfHostInterface.LogInfo("Port changed for {0} ({1}) from {2} to {3}",
                                    e.HostIpAddress,
                                    HostOrIpAddress,
                                    Port,
                                    devicePort);
                            Port = devicePort;
                        }
                        // An ordinal, case-sensitive comparison. Any difference replaces the type,
                        // including the empty value set by WaitForResetFinished, which ends that
                        // wait.
                        if (m_registrationType != e.RegistrationType)
                        {
                            // the registration type of the device changed (e.g. _ocp._tcp -> _ocp-updt._tcp)
                            OcfHostInterface.LogInfo("Registration type changed from {0} to {1} for {2} ({3}) {4}:{5}",
                                    m_registrationType,
                                    e.RegistrationType,
                                    e.HostIpAddress,
                                    HostOrIpAddress,
                                    e.HostName,
                                    e.Port);
                            m_registrationType = e.RegistrationType;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Clears the OCA session only when the lost session is the one this uploader holds.
        /// WaitForDisconnect relies on that when it checks whether both sessions are invalid.
        /// </summary>
        private void OnOcaConnectionLost(object sender, Oca.Ocf.ConnectionLostEventArgs e)
        {
            if (m_ocaSessionID == e.SessionID)
            {
                OcfHostInterface.LogInfo("OCA connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }
        }

        /// <summary>
        /// Disconnects and invalidates the OCP session when the controller reports it lost.
        /// SendData and WaitForDisconnect then see the invalid value on their next step and take
        /// their recovery paths.
        /// </summary>
        private void OnOcpConnectionLost(object sender, Ixdalin.CAP.OCP.ConnectionLostEventArgs e)
        {
            if (m_ocpSessionID == e.SessionID)
            {
                OcfHostInterface.LogInfo("OCP connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }
        }
        #endregion
    }
}
