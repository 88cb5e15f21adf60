/*
 * Uploads a firmware image to a device's application processor as a state machine that the caller
 * advances by calling ExecuteUploadStep repeatedly. Each call runs the handler for the current
 * UploadState, which may block briefly and then may pick the next state. A run goes through a
 * parameter check, connecting, starting the update, waiting for the device to drop and come back,
 * a chunked data transfer, CRC verification, reset, and a final wait for the device to report a
 * working state. The registration type chooses between the OCP and OCA command paths. Handlers for
 * lost connections, command responses and device discovery run alongside the steps, and the steps
 * poll what they change: the session IDs, the response list, the port and the registration type.
 */
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Managers;
using Oca.Ocf;
using Oca.Ocp1;
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.ApplicationProcessor
{
    /// <summary>
    /// Holds one upload's configuration, session handles, proxies and phase timers in fields, and
    /// the state never returns to Idle, so an instance carries a single run. Every failure sets
    /// m_bFailed, which nothing here clears, so a failed run still ends in Finished but reports an
    /// error status there instead of success.
    /// </summary>
    public class ApplicationProcessorUploader : BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        #region DataMembers
        private const string OBJECT_NAME = "ApplicationProcessorUploader";
        /// <summary>
        /// All time-outs are in milliseconds and measured with DateTime.Now from the first call of
        /// the step that uses them; 180000 gives the whole connect phase three minutes, across all
        /// of its attempts.
        /// </summary>
        private const int INITIAL_CONNECT_TIME_OUT = 180000; // Beware of the excessive duration of a dante ap upgrade
        /// <summary>
        /// 30 s for the device to drop its session after the update request was accepted; after
        /// that the code moves on whether or not the session dropped.
        /// </summary>
        private const int DISCONNECT_TIME_OUT = 30000;
        /// <summary>
        /// 150 s for WaitForReconnect; SendData resets the reconnect start time before each retry,
        /// so each retry gets a fresh window of this length.
        /// </summary>
        private const int RECONNECT_TIME_OUT = 150000;
        /// <summary>
        /// 180 s for WaitForResetFinished to see the device working again; it is also the scale
        /// passed to the asymptotic progress calculation in that phase.
        /// </summary>
        private const int RESET_TIME_OUT = 180000;
        /// <summary>
        /// 30 s per command in flight, used both for each data packet in SendData and for the
        /// single verify command in VerifyData.
        /// </summary>
        private const int ADD_DATA_TIME_OUT = 30000;
        /// <summary>
        /// Upper bound on each data packet; e.g. a 2500-byte image goes out as packets 1, 2 and 3
        /// of 1024, 1024 and 452 bytes.
        /// </summary>
        private const uint MAX_NUMBER_OF_BYTES_PER_PACKET = 1024;
        /// <summary>
        /// Share of the progress range given to data transfer; the reset wait reports from this
        /// value onward with a span of 20, and Finish reports 100 on success.
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 80;
        private bool m_useIpV6 = false;
        private string m_hostOrIpAddress;
        private int m_port;
        private IPAddress m_localIPAddress;
        private bool m_secure;
        /// <summary>
        /// Image bytes set through SetData; CheckParameters rejects null or empty, and SendData
        /// slices it at offset m_bytesSent.
        /// </summary>
        private byte[] m_data;
        /// <summary>
        /// Checksum passed unchanged to BeginVerifyHostProcessorImage in VerifyData.
        /// </summary>
        private uint m_crc;
        private UploadState m_uploadState = UploadState.Idle;
        /// <summary>
        /// One session handle per protocol, each holding its invalid value when no connection is
        /// open. The connection-lost handlers also reset them, which is how WaitForDisconnect and
        /// SendData learn that a session has gone.
        /// </summary>
        private SessionID m_ocpSessionID = SessionID.INVALID;
        private OcaSessionID m_ocaSessionID = OcaSessionID.Invalid;
        private OcpDeviceManagerProxy m_ocpDeviceManagerProxy = null;
        private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy = null;
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy = null;
        private OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy = null;
        /// <summary>
        /// Number of the last packet begun; it is incremented before sending, so the first packet
        /// is 1, and it is set back to 0 whenever a retry restarts the transfer.
        /// </summary>
        private uint m_packetNumber = 0;
        /// <summary>
        /// m_bytesToSend is the size of the packet in flight. m_bytesSent advances only when
        /// EndAddHostProcessorImageData reports OK, and is reset to 0 when a retry starts the image
        /// over.
        /// </summary>
        private uint m_bytesToSend = 0;
        private int m_bytesSent = 0;
        /// <summary>
        /// Handle of the asynchronous command in flight, filled by the Begin call and matched
        /// against the handles that OnResponseReceived collects.
        /// </summary>
        private uint m_commandHandle = 0;
        /// <summary>
        /// Set on any failure. Start and SendData failures still route through Resetting so the
        /// device is released, and Finish reads the flag to choose error or finished status.
        /// </summary>
        private bool m_bFailed = false;
        /// <summary>
        /// Selects the protocol branch in every step. It is read from the manager in Idle, replaced
        /// by OnDeviceDiscovered when a rediscovered device reports a different type, and emptied
        /// in WaitForResetFinished after a reconfirm so that the next discovery decides the branch.
        /// </summary>
        private string m_registrationType;
        private string m_domainName;
        /// <summary>
        /// Counts reconfirm requests sent from WaitForResetFinished; it is reset in Idle and
        /// allowed to grow while it is at most MAX_WAIT_FOR_RECONNECT_RETRY.
        /// </summary>
        private int m_waitForReconfirmSent = 0;
        /// <summary>
        /// Optional; every use is guarded by a null check. Without it, no registration type is read
        /// in Idle, so Connect takes its unknown-type branch and fails.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;
        /// <summary>
        /// Phase start times use DateTime.MinValue to mean not started, and each phase stamps its
        /// own on its first call. Only m_startCommandTime and m_startReconnectTime are ever set
        /// back to MinValue, so the connect, disconnect and reset phases are timed once per run.
        /// </summary>
        private DateTime m_startInitialConnectTime = DateTime.MinValue;
        private DateTime m_startDisconnectTime = DateTime.MinValue;
        private DateTime m_startReconnectTime = DateTime.MinValue;
        private DateTime m_startResetTime = DateTime.MinValue;
        /// <summary>
        /// Also serves as the in-flight marker: MinValue means no packet or verify command is
        /// outstanding, so the next SendData or VerifyData call begins a new one.
        /// </summary>
        private DateTime m_startCommandTime = DateTime.MinValue;
        /// <summary>
        /// Handles of responses seen since the list was last cleared. OnResponseReceived fills it,
        /// and the polling steps read and clear it while holding the list's own lock.
        /// </summary>
        private List<uint> m_receivedResponses = new List<uint>();
        private string m_pskIdentity = string.Empty; // Start with an empty PskIdentity
        // Bootloader
        private int m_bootloaderRetryCount = 0;
        private const int MAX_BOOTLOADER_RETRY = 10;
        /// <summary>
        /// Compared with &lt;=, so WaitForResetFinished sends up to nine reconfirms, for counter
        /// values 0 through 8, before it gives up.
        /// </summary>
        private const int MAX_WAIT_FOR_RECONNECT_RETRY = 8;
        #endregion

        /// <summary>
        /// Both events are invoked on the thread that runs ExecuteUploadStep. Status is raised at
        /// the start and at the end, and progress during the transfer, during the reset wait and
        /// once more on success.
        /// </summary>
        public event EventHandler<UploadEventArgs> UploadStatus;
        public event EventHandler<ProgressEventArgs> UploadProgress;

        #region IFirmwareComponentUploader

        /// <summary>
        /// Every public member throws ObjectDisposedException after disposal. The steps read these
        /// properties on each call, so values set before the first step take effect; Port is also
        /// rewritten internally when a port change is detected.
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
                    return;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Fixed component; it is carried in every status and progress event and cast to other
        /// component enums for logging and for the OCA start request.
        /// </summary>
        public OcpComponent ComponentType
        {
            get
            {
                if (!Disposed)
                {
                    return OcpComponent.OCP_COMPONENT_APPLICATION_PROCESSOR;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        public int MaximumConcurrentUploads
        {
            get
            {
                if (!Disposed)
                {
                    // int.MaxValue leaves any limit on the number of parallel uploads to the
                    // caller.
                    return int.MaxValue;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Used both as the connect target and as the key for the manager's registration type,
        /// domain and port lookups, and for matching discovery events by host name.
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
                    return;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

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
                    return;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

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
                    return;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Passed to every connect call of both protocols, and also used by OnDeviceDiscovered to
        /// map an announced insecure port to the secure one.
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
                    return;
                }

                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Stores a reference to the caller's array rather than a copy. The int CRC is cast to
        /// uint, which in the default unchecked context keeps its bits, e.g. -1 becomes 4294967295.
        /// </summary>
        public void SetData(byte[] data, int crc)
        {
            if (!Disposed)
            {
                m_data = data;
                m_crc = (uint)crc;
                return;
            }

            throw new ObjectDisposedException(OBJECT_NAME);
        }

        /// <summary>
        /// Runs exactly one state handler per call. It returns true until the call that handles
        /// Finished, which returns false, so the caller loops until false. Handlers that wait, such
        /// as connect, reconnect and the response polling, usually leave the state unchanged, so
        /// the same handler runs again on the next call.
        /// </summary>
        public bool ExecuteUploadStep()
        {
            if (!Disposed)
            {
                bool bStepWasExecuted = true;

                switch (m_uploadState)
                {
                    case UploadState.Idle:
                        // These subscriptions are removed only in the Finished case below, so a
                        // run that reaches Finished leaves no handlers attached to the shared
                        // controllers or to the manager.
                        OcpCommandHandlerController.Instance.ConnectionLost += OnOcpConnectionLost;
                        OcaCommandHandlerController.Instance.ConnectionLost += OnOcaConnectionLost;

                        m_waitForReconfirmSent = 0;

                        if (null != m_firmwareUploadManager)
                        {
                            // Registration type and domain come from the manager's record of the
                            // device; the discovery subscription lets later events update the type
                            // and the port while the run is in progress.
                            m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
                            m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);
                            m_firmwareUploadManager.DeviceDiscovered += OnDeviceDiscovered;   // subscribe to device discovery event
                            m_pskIdentity = m_firmwareUploadManager.PskIdentity;
                        }

                        // Bootloader retry
                        m_bootloaderRetryCount = 0;

                        // Idle only initialises; the parameters are checked on the next call.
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
                            m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;   // unsubscribe to device discovery event
                        }

                        // Finish raises the final status, and returning false tells the caller to
                        // stop stepping.
                        Finish();
                        bStepWasExecuted = false;
                        break;
                }

                return bStepWasExecuted;
            }

            throw new ObjectDisposedException(OBJECT_NAME);
        }
        #endregion

        #region IFirmwareUploadManagerUser
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }
        #endregion

        #region Overrides

        /// <summary>
        /// When called with disposing true it disposes any proxies still held. The references are
        /// cleared in both cases, and the finally block always lets the base class complete
        /// disposal, even if a proxy's Dispose throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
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

        #region Private Functions

        /// <summary>
        /// Checks only that image data is present. On failure it goes straight to Finished without
        /// opening any connection, and the STARTED status is raised only when the check passes.
        /// </summary>
        private void CheckParameters()
        {
            bool bCheckResult = true;
            if (null == m_data || m_data.Length == 0)
            {
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port, (OmneoComponent)(ushort)(int)ComponentType);
                bCheckResult = false;
            }

            if (bCheckResult)
            {
                NotifyUploadStatus(FirmwareUploadStatus.FIRMWARE_UPLOAD_STATUS_STARTED);
                m_uploadState = UploadState.Connecting;
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }

        }

        /// <summary>
        /// Called repeatedly while in Connecting. Each call makes one connect attempt, waits 1 s,
        /// and probes the session with a GetState request; only a successful probe moves the run on
        /// to Starting. A failed probe closes the session and waits 2 s more, and a failed connect
        /// leaves the state unchanged, so the next call tries again until three minutes after the
        /// first attempt.
        /// </summary>
        private void Connect()
        {
            if (DateTime.MinValue == m_startInitialConnectTime)
            {
                m_startInitialConnectTime = DateTime.Now;
            }

            if ((DateTime.Now - m_startInitialConnectTime).TotalMilliseconds <= INITIAL_CONNECT_TIME_OUT)
            {
                OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", HostOrIpAddress, Port);
                // The plain and the update OCP registration types share this path; the comparisons
                // are case-insensitive.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }

                    // Closes a session left over from an earlier attempt before opening a new one,
                    // so at most one OCP session is held at a time.
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }

                    // Passes the secure flag, the PSK identity and the manager's service browser,
                    // if any, to the controller, which returns the invalid ID when the connection
                    // cannot be made.
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, m_pskIdentity, serviceBrowser);
                    Thread.Sleep(1000);
                    SessionID sessionID = m_ocpSessionID;
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(sessionID, false);
                        OcpDeviceState deviceState;
                        // GetState only probes that the new session answers commands; the returned
                        // state is not examined here.
                        var statusOcpDeviceState = m_ocpDeviceManagerProxy.GetState(out deviceState);
                        if (OcpStatus.OCP_STATUS_OK == statusOcpDeviceState)
                        {
                              OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3}) and successfully sent a first command", HostOrIpAddress, Port, Secure, m_ocpSessionID);
                              m_uploadState = UploadState.Starting;
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3}) but initial command fails, try to reconnect)", HostOrIpAddress, Port, Secure, sessionID);
                            // Because set bootflag will sometimes block for a few seconds after sending a message. OcpCommandHandlerController.Instance.SendCommand doesn't return self generated SessionID.INVALID, 
                            // the method throws an exception after timeout passed. Here we should disconnect from OcpCommandHandlerController, which will non-blocking invoke the cleanup of the command
                            if (SessionID.INVALID != m_ocpSessionID)
                            {
                                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                                m_ocpSessionID = SessionID.INVALID;
                            }
                            Thread.Sleep(2000);
                        }
                        // The probe proxy is discarded in both outcomes; Start creates its own
                        // proxies on the session that remains.
                        m_ocpDeviceManagerProxy.Dispose();
                        m_ocpDeviceManagerProxy = null;
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // Cleared before each attempt, so a failed connect always leaves the invalid
                    // ID behind for the check below.
                    m_ocaSessionID = OcaSessionID.Invalid;
                    OmneoServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }

                    // The host string is used both as the address and as the second OcaString
                    // argument, together with the port, the secure flag and the PSK identity.
                    var connectParams = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress), (OcaUint16)Port, SocketNetworkProtocolType.Ocp1, serviceBrowser, new OcaString(HostOrIpAddress), Secure, new OcaString(m_pskIdentity));
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectParams);
                    System.Threading.Thread.Sleep(1000);
                    OcaSessionID sessionID = m_ocaSessionID;
                    if (OcaSessionID.Invalid != m_ocaSessionID)
                    {
                        m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(sessionID);
                        OcaDeviceState deviceState;
                        var statusOcaDeviceState = m_ocaDeviceManagerProxy.GetState(out deviceState);
                        if (OcaStatus.STATUS_OK == statusOcaDeviceState)
                        {
                            OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3}) and successfully sent a first command", HostOrIpAddress, Port, Secure, m_ocaSessionID);
                            m_uploadState = UploadState.Starting;
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3}) but initial command fails, try to reconnect)", HostOrIpAddress, Port, Secure, sessionID);
                            if (OcaSessionID.Invalid != m_ocaSessionID)
                            {
                                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                                m_ocaSessionID = OcaSessionID.Invalid;
                            }
                            Thread.Sleep(2000);
                        }
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;
                    }
                    else
                    {
                        //  if port changed then connection will fail; retrieve port from device database 
                        if (null != m_firmwareUploadManager)
                        {
                            // A port recorded by the manager that differs from Port replaces it,
                            // so the next call in this phase connects to the new port.
                            ushort port = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            if (port != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, port);
                                Port = port;
                            }
                        }
                    }
                }
                else
                {
                    // A registration type that matches neither path, including null when no
                    // manager was set, ends the run without any connection attempt.
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Unknown registration type {0} during Connect on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                }
            }
            else
            {
                // Once three minutes have passed since the first attempt, the run ends here; it
                // goes straight to Finished because no session is open.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Could not connect to upload {0} on {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Asks the device to begin an image update over the session opened by Connect. An accepted
        /// request (OK, in progress or pending) drops the proxies and moves to
        /// WaitingForDisconnect, where the code waits for the session to go. A refused request is
        /// tolerated when GetState shows the device in its bootloader and not running; the transfer
        /// then starts directly on the current session, keeping the proxies. Anything else fails
        /// and goes to Resetting.
        /// </summary>
        private void Start()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                SessionID sessionID = m_ocpSessionID;
                if (SessionID.INVALID != sessionID)
                {
                    m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(sessionID, false);
                    m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(sessionID, false);

                    OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}, secure {3}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port, Secure);
                    OcpStatus statusOcpFirmware = m_ocpFirmwareManagerProxy.BeginHostProcessorImageUpdate();

                    // INVALID_HANDLE counts as accepted only when the controller no longer
                    // considers the session valid, that is, when the session dropped while the
                    // request was being handled.
                    if (OcpStatus.OCP_STATUS_OK == statusOcpFirmware || OcpStatus.OCP_STATUS_IN_PROGRESS == statusOcpFirmware || OcpStatus.OCP_STATUS_PENDING == statusOcpFirmware || (OcpStatus.OCP_STATUS_INVALID_HANDLE == statusOcpFirmware && !OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID)))
                    {
                        m_ocpDeviceManagerProxy.Dispose();
                        m_ocpDeviceManagerProxy = null;
                        m_ocpFirmwareManagerProxy.Dispose();
                        m_ocpFirmwareManagerProxy = null;
                        m_uploadState = UploadState.WaitingForDisconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogInfo("Getting device state of {0}:{1} because BeginHostProcessorImageUpdate returned {2}", HostOrIpAddress, Port, statusOcpFirmware);
                        OcpDeviceState deviceState;

                        statusOcpFirmware = m_ocpDeviceManagerProxy.GetState(out deviceState);
                        // Example: a state with the bootloader flag set and the running flag clear
                        // skips the disconnect and reconnect phases, while a state with both flags
                        // set fails the run.
                        if ((OcpStatus.OCP_STATUS_OK == statusOcpFirmware) && deviceState.HasFlag(OcpDeviceState.DEV_STATUS_BOOTLOADER) && !deviceState.HasFlag(OcpDeviceState.DEV_STATUS_RUNNING))
                        {
                            // The firmware proxy created above stays open, and SendData uses it
                            // for the packets.
                            m_uploadState = UploadState.SendingData;
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3} and state {4}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port, statusOcpFirmware, deviceState);
                        }
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                    OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. No valid connection available", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                }
            }
            else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcaSessionID sessionID = m_ocaSessionID;
                if (OcaSessionID.Invalid != sessionID)
                {
                    m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(sessionID);
                    m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(sessionID);

                    OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                    // The component value is converted through ushort and int into the OCA
                    // component type for the request.
                    OcaStatus statusStart = m_ocaFirmwareManagerProxy.BeginActiveImageUpdate((OcaComponent)(int)(ushort)(int)ComponentType);
                    // Unlike the OCP path, INVALID_HANDLE is not accepted here.
                    if (OcaStatus.STATUS_OK == statusStart || OcaStatus.STATUS_IN_PROGRESS == statusStart || OcaStatus.STATUS_PENDING == statusStart)
                    {
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;
                        m_ocaFirmwareManagerProxy.Dispose();
                        m_ocaFirmwareManagerProxy = null;
                        m_uploadState = UploadState.WaitingForDisconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogInfo("Getting device state of {0}:{1}. Start request return code {3}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port, statusStart);
                        OcaDeviceState deviceState;
                        statusStart = m_ocaDeviceManagerProxy.GetState(out deviceState);
                        if ((OcaStatus.STATUS_OK == statusStart) && deviceState.HasFlag(OcaDeviceState.InBootloader) && !deviceState.HasFlag(OcaDeviceState.Running))
                        {
                            // SendData handles only OCP registration types, so this transition
                            // carries on only if discovery has changed m_registrationType by then.
                            m_uploadState = UploadState.SendingData;
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                            OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3} and state {4}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port, statusStart, deviceState);
                        }
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                    OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. No valid connection available", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                }
            }
            else
            {
                // An unknown type fails straight to Finished, since Reset would also reject it.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Unknown registration type {0} during Start on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Waits passively. It moves on as soon as both session IDs are invalid, which the
        /// connection-lost handlers bring about, or after 30 s regardless, and it logs when a
        /// session is still open at that point.
        /// </summary>
        private void WaitForDisconnect()
        {
            if (DateTime.MinValue == m_startDisconnectTime)
            {
                m_startDisconnectTime = DateTime.Now;
            }

            if (((DateTime.Now - m_startDisconnectTime).TotalMilliseconds > DISCONNECT_TIME_OUT) || ((SessionID.INVALID == m_ocpSessionID) && (OcaSessionID.Invalid == m_ocaSessionID)))
            {
                m_uploadState = UploadState.WaitingForReconnect;
                if ((SessionID.INVALID != m_ocpSessionID) || (OcaSessionID.Invalid != m_ocaSessionID))
                {
                    OcfHostInterface.LogInfo("Device on {0}:{1} not disconnected after {2} seconds.", HostOrIpAddress, Port, DISCONNECT_TIME_OUT/1000);
                }
            }
        }

        /// <summary>
        /// For OCP types each call makes one connect attempt with a 1 s pause and, on success,
        /// opens a fresh firmware proxy and resumes SendingData. For OCA types it only sleeps 500
        /// ms per call, waiting for OnDeviceDiscovered to change m_registrationType to a type whose
        /// branch connects. When 150 s pass without success it fails and goes to Resetting.
        /// </summary>
        private void WaitForReconnect()
        {
            if (DateTime.MinValue == m_startReconnectTime)
            {
                m_startReconnectTime = DateTime.Now;
            }

            if ((DateTime.Now - m_startReconnectTime).TotalMilliseconds <= RECONNECT_TIME_OUT)
            {
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    IServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }

                    // A session still open here, e.g. when WaitForDisconnect gave up after 30 s,
                    // is closed first, so the device is reached through a new session.
                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connection still active to {0}:{1} disconnecting now (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }

                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, m_pskIdentity, serviceBrowser);
                    Thread.Sleep(1000);
                    SessionID sessionID = m_ocpSessionID;
                    if (SessionID.INVALID != sessionID)
                    {
                        OcfHostInterface.LogInfo("Reconnected to {0}:{1} (session = {2})", HostOrIpAddress, Port, sessionID);
                        // Replaces any firmware proxy bound to an old session; the device manager
                        // proxy is not recreated, because SendData and VerifyData need only the
                        // firmware proxy.
                        if (null != m_ocpFirmwareManagerProxy)
                        {
                            m_ocpFirmwareManagerProxy.Dispose();
                        }
                        m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(sessionID, false);
                        m_uploadState = UploadState.SendingData;
                    }
                    else
                    {
                        OcfHostInterface.LogInfo("Reconnect failed for {0}:{1}", HostOrIpAddress, Port);
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Wait for the registration type to change to bootloader (current {0}) during WaitForReconnect on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                    Thread.Sleep(500);
                    
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Unexpected registration type {0} during WaitForReconnect on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Resetting;
                OcfHostInterface.LogError("Could not reconnect to upload {0} on {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Moves the image one packet at a time with a begin, poll and end pattern. A call with no
        /// command in flight begins the next packet and stamps m_startCommandTime, and every call
        /// then checks whether that packet's response handle has arrived. A confirmed packet
        /// advances the offset and clears the stamp so the next call sends the following packet,
        /// and after the last one the run moves to VerifyingData. A lost session, a refused Begin
        /// call or 30 s without a response restarts the whole image through WaitingForReconnect.
        /// </summary>
        private void SendData()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                if (SessionID.INVALID == m_ocpSessionID)
                {
                    OcfHostInterface.LogError("Connection lost during SendData packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                    // Once MAX_BOOTLOADER_RETRY restarts have been used, the run fails and goes to
                    // Resetting, as it does in the two matching branches below.
                    if (m_bootloaderRetryCount < MAX_BOOTLOADER_RETRY)
                    {
                        OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                        m_bootloaderRetryCount++;

                        // Restarting resets the packet counter and the offset, so after
                        // reconnecting the transfer starts again at packet 1 and byte 0. Clearing
                        // the reconnect time gives WaitForReconnect a new 150 s window.
                        m_packetNumber = 0;
                        m_bytesSent = 0;
                        m_startReconnectTime = DateTime.MinValue;
                        m_uploadState = UploadState.WaitingForReconnect;
                    }
                    else
                    {
                        OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                        m_bFailed = true;
                        m_uploadState = UploadState.Resetting;
                    }
                }
                else if (!m_bFailed && DateTime.MinValue == m_startCommandTime)
                {
                    // Subscribing before the Begin call means a response that arrives quickly is
                    // still recorded in m_receivedResponses.
                    OcpCommandHandlerController.Instance.ResponseReceived += OnResponseReceived;
                    m_startCommandTime = DateTime.Now;
                    // Remaining bytes capped at 1024; e.g. with 2500 bytes and 2048 already
                    // confirmed, 452 remain and form the last packet.
                    m_bytesToSend = (uint)(m_data.Length - m_bytesSent);
                    if (MAX_NUMBER_OF_BYTES_PER_PACKET < m_bytesToSend)
                    {
                        m_bytesToSend = MAX_NUMBER_OF_BYTES_PER_PACKET;
                    }
                    byte[] packetData = new byte[(int)m_bytesToSend];
                    Array.Copy(m_data, m_bytesSent, packetData, 0, m_bytesToSend);
                    m_packetNumber++;
                    // The handle written to m_commandHandle is what the poll below looks for; a
                    // false return means the packet was not sent.
                    if (!m_ocpFirmwareManagerProxy.BeginAddHostProcessorImageData(m_packetNumber, packetData, out m_commandHandle, IntPtr.Zero))
                    {
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        m_startCommandTime = DateTime.MinValue;
                        if (m_bootloaderRetryCount < MAX_BOOTLOADER_RETRY)
                        {
                            OcfHostInterface.LogWarning("SendData: Sending packet {0} to {1}:{2} failed, retry count {3}", m_packetNumber, HostOrIpAddress, Port, m_bootloaderRetryCount);
                            // Closes the session so that WaitForReconnect opens a new one for the
                            // restart.
                            OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                            m_ocpSessionID = SessionID.INVALID;
                            m_bootloaderRetryCount++;
                            
                            m_packetNumber = 0;
                            m_bytesSent = 0;
                            m_startReconnectTime = DateTime.MinValue;
                            m_uploadState = UploadState.WaitingForReconnect;                               
                        }
                        else
                        {
                            OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                            m_bFailed = true;
                            m_uploadState = UploadState.Resetting;
                        }
                    }
                }

                // Runs in the same call right after a Begin, so a response that is already in is
                // consumed without waiting another step; it is skipped once a branch above has
                // left SendingData.
                if (!m_bFailed && UploadState.SendingData == m_uploadState)
                {
                    DateTime dateTimeNow = DateTime.Now;
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) && (dateTimeNow - m_startCommandTime).TotalMilliseconds <= ADD_DATA_TIME_OUT)
                    {
                        // Enter and Exit on the list guard it against OnResponseReceived, which
                        // adds to the same list; both branches below release the lock before
                        // calling into the proxy.
                        Monitor.Enter(m_receivedResponses);
                        if (m_receivedResponses.Contains(m_commandHandle))
                        {
                            // Clearing also drops any other collected handles, so only the handle
                            // of the packet in flight counts.
                            m_receivedResponses.Clear();
                            Monitor.Exit(m_receivedResponses);
                            var statusOcpFirmware = m_ocpFirmwareManagerProxy.EndAddHostProcessorImageData(m_commandHandle);
                            if (OcpStatus.OCP_STATUS_OK == statusOcpFirmware)
                            {
                                m_bytesSent += (int)m_bytesToSend;
                                // Progress covers the 0 to 80 share in proportion to the bytes
                                // confirmed so far against the image length.
                                NotifyUploadProgress(ProgressCalculator.CalculateProgress(0, DATA_TRANSPORT_PROGRESS_PART, m_bytesSent, m_data.Length));
                                // Equality ends the transfer; because each packet is capped at the
                                // remaining byte count, m_bytesSent reaches m_data.Length exactly.
                                if (m_bytesSent == m_data.Length)
                                {
                                    m_uploadState = UploadState.VerifyingData;
                                }
                            }
                            else
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Resetting;
                                OcfHostInterface.LogError("Could not send packet {0} for {1} to {2}:{3}. Result = {4}", m_packetNumber, (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port, statusOcpFirmware);
                            }
                            // Unsubscribing and clearing the stamp after every packet means the
                            // next call subscribes again and begins the next packet.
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
                        // The cause decides only the log message; both cases close the session and
                        // take the same retry path below.
                        if (!OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                        {
                            OcfHostInterface.LogWarning("Failed to send packet {0} for {1} to {2}:{3}, session invalid", m_packetNumber, (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Timed out sending packet {0} for {1} to {2}:{3}, session invalid", m_packetNumber, (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                        }
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        if (!OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID))
                        {
                            OcfHostInterface.LogInfo("Unable to disconnect from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        }
                        m_ocpSessionID = SessionID.INVALID;
                        m_startCommandTime = DateTime.MinValue;

                        // Bootloader retry
                        if (m_bootloaderRetryCount < MAX_BOOTLOADER_RETRY)
                        {
                            OcfHostInterface.LogWarning("SendData: Bootloader wait for reconnect for device {0}:{1}, retry count {2}", HostOrIpAddress, Port, m_bootloaderRetryCount);
                            m_bootloaderRetryCount++;

                            m_packetNumber = 0;
                            m_bytesSent = 0;
                            m_startReconnectTime = DateTime.MinValue;
                            m_uploadState = UploadState.WaitingForReconnect;
                        }
                        else
                        {
                            OcfHostInterface.LogError("Retry count exceeded, send data failed for {0} to {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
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
        /// Sends the stored CRC in one verify command and polls for its response the same way
        /// SendData does, with the same 30 s limit. A completed or timed-out verification always
        /// goes to Resetting so the update is ended on the device; a mismatch, a refused Begin call
        /// or a timeout sets the failure flag first.
        /// </summary>
        private void VerifyData()
        {
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                if (DateTime.MinValue == m_startCommandTime)
                {
                    OcpCommandHandlerController.Instance.ResponseReceived += OnResponseReceived;
                    m_startCommandTime = DateTime.Now;
                    OcfHostInterface.LogInfo("Verifying {0} image on {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                    if (!m_ocpFirmwareManagerProxy.BeginVerifyHostProcessorImage(m_crc, out m_commandHandle, IntPtr.Zero))
                    {
                        m_bFailed = true;
                        OcfHostInterface.LogError("Begin verification of {0} on {1}:{2} failed.", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        m_startCommandTime = DateTime.MinValue;
                        m_uploadState = UploadState.Resetting;
                    }
                }
                // After a refused Begin call just above, the flag skips polling, and the run is
                // already headed for Resetting.
                if (!m_bFailed)
                {
                    DateTime dateTimeNow = DateTime.Now;
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) && (dateTimeNow - m_startCommandTime).TotalMilliseconds <= ADD_DATA_TIME_OUT)
                    {
                        Monitor.Enter(m_receivedResponses);
                        if (m_receivedResponses.Contains(m_commandHandle))
                        {
                            m_receivedResponses.Clear();
                            Monitor.Exit(m_receivedResponses);
                            var statusOcpFirmware = m_ocpFirmwareManagerProxy.EndVerifyHostProcessorImage(m_commandHandle);
                            if (OcpStatus.OCP_STATUS_OK != statusOcpFirmware)
                            {
                                OcfHostInterface.LogError("Verification of {0} on {1}:{2} failed. Result = {3}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port, statusOcpFirmware);
                                m_bFailed = true;
                            }
                            else
                            {
                                OcfHostInterface.LogInfo("Verified {0} on {1}:{2}.", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                            }
                            // Resetting follows both a passed and a failed verification, so the
                            // device is always told the update has ended.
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
                        OcfHostInterface.LogError("Timeout verification of {0} on {1}:{2} failed.", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
                        m_uploadState = UploadState.Resetting;
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnResponseReceived;
                        m_startCommandTime = DateTime.MinValue;
                        m_bFailed = true;
                    }
                }
            }
            else
            {
                // For other registration types no verify command is sent. A run with no command
                // time stamped fails to Resetting, while one with a stamp goes straight to
                // WaitingForResetFinished.
                if (DateTime.MinValue == m_startCommandTime)
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Resetting;
                }
                else
                {
                    m_uploadState = UploadState.WaitingForResetFinished;
                }
                m_startCommandTime = DateTime.MinValue;
                OcfHostInterface.LogWarning("Unexpected registration type {0} during VerifyData on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Ends the image update when an OCP firmware proxy exists, ignoring its result, then
        /// releases every proxy and session of both protocols. OCP types continue to
        /// WaitingForResetFinished, where the device is reconnected, and the update registration
        /// type also triggers a reconfirm of its service through the manager. Any other type ends
        /// the run as a failure here.
        /// </summary>
        private void Reset()
        {
            // Only try to set it, but don't fail if this fails !!
            if (null != m_ocpFirmwareManagerProxy)
            {
                OcfHostInterface.LogInfo("Resetting device on {0}:{1}", HostOrIpAddress, Port);
                m_ocpFirmwareManagerProxy.EndHostProcessorImageUpdate();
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

            // Sessions are closed after their proxies are disposed, so no proxy is left referring
            // to a closed session.
            if (SessionID.INVALID != m_ocpSessionID)
            {
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                OcfHostInterface.LogInfo("Disconnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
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

            if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                m_uploadState = UploadState.WaitingForResetFinished;
                // This check is an exact string comparison, not the case-insensitive one used on
                // the line above.
                if (null != m_firmwareUploadManager && FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT == m_registrationType)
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
        /// Polls for up to 180 s after its first call for the restarted device to report a working
        /// state, raising the progress beyond 80 on each call. Each OCP or OCA call opens a
        /// session, waits 2 s, reads the device state, decides, and closes the session again. A
        /// pending or in-progress status, or a failed connect, just leaves the state for another
        /// try. For the update registration type it asks the manager to reconfirm the service
        /// instead and clears the type, so the next discovery event picks the branch.
        /// </summary>
        private void WaitForResetFinished()
        {
            if (DateTime.MinValue == m_startResetTime)
            {
                m_startResetTime = DateTime.Now;
            }

            var now = DateTime.Now;
            var timeDiff = (now - m_startResetTime).TotalMilliseconds;
            if (timeDiff <= RESET_TIME_OUT)
            {
                // Passes the start of 80, a span of 20, the elapsed time and the 180 s limit to
                // ProgressCalculator, so this phase fills the range left after the data transfer.
                NotifyUploadProgress(ProgressCalculator.CalculateAsymptoticProgress(DATA_TRANSPORT_PROGRESS_PART, 20, timeDiff, RESET_TIME_OUT));
                // Only the plain OCP type connects here; the update type is handled further down.
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCP.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}", Secure ? "secure" : "insecure", HostOrIpAddress, Port);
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

                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, m_pskIdentity, serviceBrowser);
                    Thread.Sleep(2000);
                    SessionID sessionID = m_ocpSessionID;
                    if (SessionID.INVALID != sessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})", HostOrIpAddress, Port, sessionID);
                        m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(sessionID, false);

                        OcpDeviceState deviceState;
                        var statusOcpDeviceState = m_ocpDeviceManagerProxy.GetState(out deviceState);
                        if (OcpStatus.OCP_STATUS_OK == statusOcpDeviceState)
                        {
                            // Operational or power-save counts as restarted; any other state
                            // reported with OK fails the run.
                            if (deviceState.HasFlag(OcpDeviceState.DEV_STATUS_OPERATIONAL) || deviceState.HasFlag(OcpDeviceState.DEV_STATUS_POWER_SAVE))
                            {
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                            }
                            else
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, statusOcpDeviceState, deviceState);
                            }
                        }
                        else if (OcpStatus.OCP_STATUS_PENDING != statusOcpDeviceState && OcpStatus.OCP_STATUS_IN_PROGRESS != statusOcpDeviceState)
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, statusOcpDeviceState, deviceState);
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("OCP Connection to Device {0}:{1} seems invalid. Retry connecting", HostOrIpAddress, Port);
                        }
                        // The session opened for this check is always closed, whatever was
                        // decided, so each retry starts from a new connection.
                        m_ocpDeviceManagerProxy.Dispose();
                        m_ocpDeviceManagerProxy = null;
                        OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                        OcfHostInterface.LogInfo("Disconnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
                        m_ocpSessionID = SessionID.INVALID;
                    }
                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}", Secure ? "secure" : "insecure", HostOrIpAddress, Port);
                    OmneoServiceBrowser serviceBrowser = null;
                    if (null != m_firmwareUploadManager)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                    }
                    else
                    {
                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                    }

                    var connectParams = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress), (OcaUint16)Port, SocketNetworkProtocolType.Ocp1, serviceBrowser, new OcaString(HostOrIpAddress), m_secure, new OcaString(m_pskIdentity));
                    m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectParams);
                    Thread.Sleep(2000);
                    OcaSessionID sessionID = m_ocaSessionID;
                    if (OcaSessionID.Invalid != sessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                        m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(sessionID);

                        OcaDeviceState deviceState;

                        var statusOcaDeviceState = m_ocaDeviceManagerProxy.GetState(out deviceState);
                        if (OcaStatus.STATUS_OK == statusOcaDeviceState)
                        {

                            // Unlike the OCP path, the OCA path also accepts PoweredUp as a
                            // successful restart.
                            if (deviceState.HasFlag(OcaDeviceState.PoweredUp) || deviceState.HasFlag(OcaDeviceState.Operational) || deviceState.HasFlag(OcaDeviceState.PowerSave))
                            {
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                            }
                            else
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, statusOcaDeviceState, deviceState);
                            }
                        }
                        else if (OcaStatus.STATUS_PENDING != statusOcaDeviceState && OcaStatus.STATUS_IN_PROGRESS != statusOcaDeviceState)
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, statusOcaDeviceState, deviceState);
                        }
                        else
                        {
                            OcfHostInterface.LogInfo("OCA Connection to Device {0}:{1} seems invalid. Retry connecting", HostOrIpAddress, Port);
                        }
                        m_ocaDeviceManagerProxy.Dispose();
                        m_ocaDeviceManagerProxy = null;
                        OcaCommandHandlerController.Instance.Disconnect(sessionID);
                        OcfHostInterface.LogInfo("Disconnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, sessionID);
                        m_ocaSessionID = OcaSessionID.Invalid;
                    }
                    else
                    {
                        //  if port changed then connection will fail; retrieve port from device database
                        if (null != m_firmwareUploadManager)
                        {
                            // A port recorded by the manager that differs from Port replaces it,
                            // so the next call in this phase connects to the new port.
                            ushort port = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            if (port != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, port);
                                Port = port;
                            }
                        }
                    }

                }
                else if (FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)) // OCP-UPDT host-mode registration device on remote host
                {
                    // registration type unchanged ... need to wait for discovery event and switch to operational port before attempting OCA connection
                    // while waiting for discovery event, send reconfirm messages repeatedly 
                    if ((now - m_startResetTime).TotalMilliseconds > 2000)
                    {
                        // Reconfirms start only 2 s after the reset wait began. Clearing
                        // m_registrationType makes later calls skip every branch until
                        // OnDeviceDiscovered sets a type again; if it is the update type again,
                        // another reconfirm follows. For example, the ninth reconfirm uses counter
                        // value 8, and the tenth arrival of the update type fails the run.
                        if (m_waitForReconfirmSent <= MAX_WAIT_FOR_RECONNECT_RETRY)
                        {
                            OcfHostInterface.LogInfo("Reconfirm {0} {1} during WaitForResetFinished", HostOrIpAddress, FirmwareUploadManagerHelpers.REG_TYPE_OCP_UPDT);
                            m_registrationType = string.Empty;
                            m_waitForReconfirmSent++;
                            if (null != m_firmwareUploadManager)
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
                    // The failsafe registration type counts as a failed restart and ends the run
                    // at once, without waiting for the timeout.
                    if (FirmwareUploadManagerHelpers.REG_TYPE_DANTE_FAILSAFE.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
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
                // After 180 s without a working state the run ends as a failure; no session is
                // open here, because each attempt closes its own.
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Could not reconnect after upload {0} during WaitForResetFinished on {1}:{2}", (OmneoComponent)(ushort)(int)ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Raises the error status when any step failed; otherwise it raises finished, then a final
        /// progress of 100.
        /// </summary>
        private void Finish()
        {
            if (m_bFailed)
            {
                NotifyUploadStatus(FirmwareUploadStatus.FIRMWARE_UPLOAD_STATUS_ERROR);
            }
            else
            {
                NotifyUploadStatus(FirmwareUploadStatus.FIRMWARE_UPLOAD_STATUS_FINISHED);
                NotifyUploadProgress(100);
            }
        }

        /// <summary>
        /// Handlers receive this uploader as the sender along with the component type, host and
        /// port, so one handler can serve several uploaders.
        /// </summary>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            if (null != UploadStatus)
            {
                UploadStatus(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
            }
        }

        private void NotifyUploadProgress(double progress)
        {
            if (null != UploadProgress)
            {
                UploadProgress(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
            }
        }

        /// <summary>
        /// Records every response handle the controller reports, not only this upload's, and the
        /// polling steps look only for their own m_commandHandle. It is subscribed only while a
        /// packet or verify command is in flight.
        /// </summary>
        private void OnResponseReceived(object sender, Ixdalin.CAP.OCP.ResponseReceivedEventArgs e)
        {
            lock (m_receivedResponses)
            {
                m_receivedResponses.Add(e.Handle);
            }
        }

        /// <summary>
        /// Matches discovery events by host name, ignoring case, and updates Port and
        /// m_registrationType, which is what lets WaitForReconnect and WaitForResetFinished
        /// proceed. When the device is announced on the insecure port but this upload is secure,
        /// the secure port is used instead. Removal events are ignored, and nothing changes after
        /// disposal.
        /// </summary>
        private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            if (!Disposed)
            {
              if (e.Added && e.HostName.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase))
              {
                ushort port = e.Port;
                if ((OcpConstants.INSECURE_CONNECTION_PORT == port) && (m_secure))
                {
                    port = OcpConstants.SECURE_CONNECTION_PORT;
                }

                if (port != Port)
                {
                  OcfHostInterface.LogInfo("Port changed for {0} ({1}) from {2} to {3}", e.HostIpAddress, HostOrIpAddress, Port, port);
                  Port = port;
                }

                if (m_registrationType != e.RegistrationType)
                {
                    OcfHostInterface.LogInfo("Registration type changed from {0} to {1} for {2} ({3}) {4}:{5}", m_registrationType, e.RegistrationType, e.HostIpAddress, HostOrIpAddress, e.HostName, e.Port);
                    m_registrationType = e.RegistrationType;   
                }

              }
            }
        }

        /// <summary>
        /// Reacts only to this upload's session. Clearing the ID lets WaitForDisconnect move on,
        /// and the later steps open a new session.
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
        /// Reacts only to this upload's session. SendData sees the invalid ID on its next call and
        /// starts a retry, and WaitForDisconnect treats it as the device having dropped.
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

        /// <summary>
        /// Listed in the order a successful run normally passes through them, though Start may jump
        /// directly to SendingData, and failures jump to Resetting or Finished.
        /// </summary>
        private enum UploadState
        {
            Idle,
            CheckParameters,
            Connecting,
            Starting,
            WaitingForDisconnect,
            WaitingForReconnect,
            SendingData,
            VerifyingData,
            Resetting,
            WaitingForResetFinished,
            Finished
        }
    }
}
