/*
 * Uploads a firmware image to one component of a networked device, using either an OCP or an OCA
 * control connection, chosen by the registration type the discovery manager reports for the host.
 * A caller sets the target, the image and the firmware upload manager, then calls
 * ExecuteUploadStep in a loop; each call does the work of the current UploadState and may move it
 * on. The order is: connect with retries, publish the image on the shared TFTP server and ask the
 * device to fetch it, wait for Updating, wait for the transfer to end, wait for the device to
 * leave Updating and unlock its firmware manager, then tear down and report. Event handlers on
 * other threads write the device state, the TFTP finished signal, received response handles, the
 * failsafe flag, the port and the registration type, and the step methods read them. Results go
 * out through UploadStatus and UploadProgress; Finish and Dispose release connections, proxies and
 * TFTP registrations.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Net;
using System.Threading;
using Ixdalin.CAP.OCP;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.CAP.OCP.Proxies;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.Helpers.Tftp;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.HostInterface.Interfaces;
using Oca.Ocf;
using Oca.Occ.ControlClasses;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.DataTypes.Network;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Events;
using Oca.Occ.Proxies.Managers;
using Oca.Occ.Proxies.Managers.Events;
using Oca.Ocp1;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze
{
    /// <summary>
    /// Subclasses supply ComponentType and the base image file name through the constructor.
    /// Everything else, from connection handling to the state machine and teardown, is shared by
    /// all subclasses.
    /// </summary>
    public abstract class FpgaMicroBlazeUploader : BaseClass
    {
        private const string OBJECT_NAME = "FpgaMicroBlazeUploader";
        /// <summary>
        /// Appended to the per-host image file name that is registered in the TFTP server and sent
        /// to the device in the begin-update request.
        /// </summary>
        private const string IMAGE_FILE_NAME_EXTENSION = ".dnt";
        /// <summary>
        /// Share of the 0–100 progress scale given to the TFTP transfer. OnSessionProgress maps
        /// transfer progress into the range 0 to this value. WaitForStateOperational reports the
        /// remaining 70 points while the device installs the image.
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 30.0;
        /// <summary>
        /// Milliseconds (30 s) that WaitForStateUpdating polls for the Updating flag. The time is
        /// counted from its first call.
        /// </summary>
        private const int WAIT_UPDATING_TIME_OUT = 30000;
        /// <summary>
        /// Milliseconds (300 s) allowed for the data transfer. The same limit is used for the wait
        /// for the Operational state, which is measured from the start of the Updating wait.
        /// </summary>
        private const int WAIT_OPERATIONAL_TIME_OUT = 300000;
        /// <summary>
        /// Passed to TftpServerHelper.StartUsingServer together with the local address when this
        /// uploader starts using the server.
        /// </summary>
        private const byte PROGRESS_INTERVAL_PERCENTAGE = 5;

        /// <summary>
        /// Prefix of the TFTP file name. Start appends the sanitised host and the extension to it.
        /// </summary>
        private string m_baseImageFileName;

        private bool m_useIpV6;
        private string m_hostOrIpAddress;
        private int m_port;
        private IPAddress m_localIPAddress;
        private bool m_secure;
        /// <summary>
        /// Image bytes supplied by SetData. Connect refuses to go on while this is null or empty,
        /// and Start hands it to the TFTP server.
        /// </summary>
        private byte[] m_data;

        /// <summary>
        /// Steps of the upload in the order ExecuteUploadStep runs them. Any failure jumps straight
        /// to Finished with m_bFailed set, so Finished is reached on both success and failure.
        /// </summary>
        private enum UploadState
        {
            Idle,
            Connecting,
            Starting,
            WaitingForStateUpdating,
            WaitingForAllDataSent,
            WaitingForStateOperational,
            Finished
        }

        /// <summary>
        /// Extra connect attempts allowed after the first. With 5, the counter climbs 0→5 over five
        /// failures, and the sixth failed attempt ends the upload.
        /// </summary>
        private static int MAX_RETRIES_CONNECT = 5;

        /// <summary>
        /// Starts at Idle, the default enum value. Only the step methods change it, and they do so
        /// one step per ExecuteUploadStep call.
        /// </summary>
        private UploadState m_uploadState;

        /// <summary>
        /// Set once StartUsingServer succeeds and the TFTP handlers are attached. Finish and
        /// Dispose use it to detach them and call StopUsingServer exactly once.
        /// </summary>
        private bool m_bTftpServerInUse;
        private SessionID m_ocpSessionID;
        private OcaSessionID m_ocaSessionID;
        private string m_imageFileName;

        /// <summary>
        /// Set by OnSessionFinished on the TFTP thread and awaited in WaitForAllDataSent. Being
        /// auto-reset, each signal releases a single wait.
        /// </summary>
        private AutoResetEvent m_dataTransferFinished = new AutoResetEvent(false);
        /// <summary>
        /// Result of the finished TFTP session. It is written just before the event is set, so
        /// WaitForAllDataSent reads it after a successful wait.
        /// </summary>
        private TftpFinishedEventArgs.TftpFinishedState m_dataTransferFinishedState;

        private OcpDeviceManagerProxy m_ocpDeviceManagerProxy;
        private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy;
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;
        private OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy;
        private OcaSubscriptionManagerProxy m_ocaSubscriptionManagerProxy;
        /// <summary>
        /// Any step that gives up sets this. Finish then reports Failed instead of Updated.
        /// </summary>
        private bool m_bFailed;
        /// <summary>
        /// Set from the failsafe discovery callback. Only WaitForStateOperational checks it: it
        /// fails the upload there and clears the flag.
        /// </summary>
        private bool m_bFailSafe;

        /// <summary>
        /// False until a GetState poll in WaitForStateOperational succeeds. After that, the state
        /// kept up to date by the StateChanged handlers is checked before polling again. A failed
        /// BeginUnlock clears it, which forces a fresh poll.
        /// </summary>
        private bool m_bTrustEvents;
        /// <summary>
        /// MinValue means the Updating wait has not begun. The first WaitForStateUpdating call
        /// stamps it, and it is never reset, so the Operational timeout also counts from here.
        /// </summary>
        private DateTime m_startWaitUpdatingTime = DateTime.MinValue;
        private DateTime m_startTransferTime = DateTime.MinValue;

        /// <summary>
        /// Handle returned by BeginUnlock. Response handlers collect handles, and this one is
        /// matched against them before EndUnlock is called.
        /// </summary>
        private uint m_ocpCommandHandle;
        private OcaUint32 m_ocaCommandHandle;
        /// <summary>
        /// MinValue means no unlock request is outstanding. A set time means the code waits up to
        /// 90 s for the response to the handle above.
        /// </summary>
        private DateTime m_startCommandTime = DateTime.MinValue;
        /// <summary>
        /// Handles of responses that arrive on the command handler's thread. The list object itself
        /// is the lock shared with WaitForStateOperational.
        /// </summary>
        private List<uint> m_receivedOcpResponses = new List<uint>();
        private List<OcaUint32> m_receivedOcaResponses = new List<OcaUint32>();

        /// <summary>
        /// Discovery registration type that selects the OCP or OCA branch in every step. It is read
        /// on the Idle step and may change later in OnDeviceDiscovered.
        /// </summary>
        private string m_registrationType;
        private string m_domainName;
        /// <summary>
        /// May be null. In that case no registration type or domain is read and no discovery events
        /// are received, so Connect falls into its unknown-registration-type path.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Last known OCP device flags. They are updated by polling in the step methods and by
        /// OnOcpDeviceStateChanged from proxy events.
        /// </summary>
        private OcpDeviceState m_ocpDeviceState;
        private OcaDeviceState m_ocaDeviceState;

        /// <summary>
        /// Number of consecutive failed connect attempts, compared with MAX_RETRIES_CONNECT. It is
        /// reset to 0 on success.
        /// </summary>
        private int m_connectRetry;

        /// <summary>
        /// Local OCA object registered in the root block. Device property-change notifications are
        /// delivered to it, and it raises StateChanged into OnOcaDeviceManagerStateChanged.
        /// </summary>
        private OcaDeviceManagerEventHandler m_ocaDeviceManagerEventHandler;

        /// <summary>
        /// Event and callback method used for the OCA subscription. They are kept so Finish and
        /// Dispose can remove the same subscription later.
        /// </summary>
        private OcaEvent m_ocaEvent;
        private OcaMethod m_method;

        /// <summary>
        /// Component being updated. It is cast through ushort to the OCA and OMNEO component enums
        /// for requests and log messages.
        /// </summary>
        public abstract OcpComponent ComponentType { get; }


        #region Public events

        /// <summary>
        /// Raised with Connected after a successful connect, and with Updated or Failed from
        /// Finish.
        /// </summary>
        public event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// Raised with a value from 0 to 100: TFTP progress, then progress toward the Operational
        /// state, then 100 on success.
        /// </summary>
        public event EventHandler<ProgressEventArgs> UploadProgress;

        #endregion Public events

        #region Public properties

        /// <summary>
        /// Fixed limit of 50 reported to callers. The class itself does nothing to enforce it.
        /// </summary>
        public int MaximumConcurrentUploads
        {
            get
            {
                if (Disposed)
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }

                return 50;
            }
        }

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

        /// <summary>
        /// Target host name or address. The discovery callbacks compare against it, and Start
        /// builds the TFTP file name from it.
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
        /// Control port. Connect changes it when the upload manager reports a different port, and
        /// OnDeviceDiscovered changes it when a device is rediscovered.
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
        /// Chooses a secure connection. OnDeviceDiscovered also uses it to move the discovered port
        /// from 0x24FE to 0x24FF.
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

        #endregion Public properties

        #region Public methods

        /// <summary>
        /// Only records the base name. Target, data and upload manager must be set through the
        /// properties, SetData and SetFirmwareUploadManager before the first ExecuteUploadStep
        /// call.
        /// </summary>
        protected FpgaMicroBlazeUploader(string baseImageFileName)
        {
            m_baseImageFileName = baseImageFileName;
        }

        /// <summary>
        /// Releases whatever the step sequence left open when a caller stops before reaching
        /// Finished. Every resource is checked before it is released, so running this after Finish
        /// only repeats harmless detaches.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    if (disposing)
                    {
                        // Removing event handlers that were never attached does nothing, so these
                        // run even when the Idle step never did.
                        OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
                        OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;

                        if (m_firmwareUploadManager != null)
                        {
                            m_firmwareUploadManager.FailsafeDeviceDiscovered -= OnFailsafeDeviceDiscovered;
                            m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;
                        }

                        if (m_ocpDeviceManagerProxy != null)
                        {
                            m_ocpDeviceManagerProxy.StateChanged -= OnOcpDeviceStateChanged;

                            m_ocpDeviceManagerProxy.Dispose();
                        }

                        if (m_ocpFirmwareManagerProxy != null)
                        {
                            m_ocpFirmwareManagerProxy.Dispose();
                        }

                        if (m_ocaSubscriptionManagerProxy != null)
                        {
                            // Removing the subscription needs a live OCA session. It is skipped
                            // once OnOcaConnectionLost or a reconnect has set the session to
                            // Invalid.
                            if (OcaSessionID.Invalid != m_ocaSessionID)
                            {
                                m_ocaSubscriptionManagerProxy.RemoveSubscription(m_ocaEvent, m_method);
                            }

                            m_ocaSubscriptionManagerProxy.Dispose();
                        }

                        if (m_ocaDeviceManagerProxy != null)
                        {
                            m_ocaDeviceManagerProxy.Dispose();
                        }

                        if (m_ocaFirmwareManagerProxy != null)
                        {
                            m_ocaFirmwareManagerProxy.Dispose();
                        }

                        if (m_ocaDeviceManagerEventHandler != null)
                        {
                            OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);
                            m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;

                            m_ocaDeviceManagerEventHandler.Dispose();
                        }

                        // Each session is disconnected only while its ID is valid, then marked
                        // invalid, so no session is disconnected twice.
                        if (OcaSessionID.Invalid != m_ocaSessionID)
                        {
                            OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                            OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                                     m_ocaSessionID);
                            m_ocaSessionID = OcaSessionID.Invalid;
                        }

                        if (SessionID.INVALID != m_ocpSessionID)
                        {
                            OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                            OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                                     m_ocpSessionID);
                            m_ocpSessionID = SessionID.INVALID;
                        }

                        // Unregisters the per-host image from the shared TFTP server so later
                        // uploads do not find a stale file.
                        if (m_imageFileName != null)
                        {
                            TftpServerHelper.RemoveData(m_imageFileName);
                            m_imageFileName = null;
                        }

                        if (m_bTftpServerInUse)
                        {
                            TftpServerHelper.SessionFinished -= OnSessionFinished;
                            TftpServerHelper.SessionProgress -= OnSessionProgress;
                            TftpServerHelper.StopUsingServer();
                            m_bTftpServerInUse = false;
                        }
                    }

                    // The fields are cleared outside the disposing check, so they end up null on
                    // both dispose paths.
                    m_ocpDeviceManagerProxy = null;
                    m_ocpFirmwareManagerProxy = null;
                    m_ocaSubscriptionManagerProxy = null;
                    m_ocaDeviceManagerEventHandler = null;
                    m_ocaDeviceManagerProxy = null;
                    m_ocaFirmwareManagerProxy = null;
                    // The wait handle is closed even when disposing is false. In that path the
                    // TFTP handlers are not detached first.
                    m_dataTransferFinished.Close();
                }
            }
            finally
            {
                // Sits in finally so base disposal still happens if one of the teardown calls
                // above throws.
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Keeps a reference to the image without copying it. The crc argument is not used by this
        /// method.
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
        /// Runs one step of the upload and returns false only after Finish has run in the Finished
        /// state. Connection-lost and discovery handlers are attached on the Idle step and detached
        /// in Finished, or in Dispose when a caller stops calling early.
        /// </summary>
        public bool ExecuteUploadStep()
        {
            if (Disposed)
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }

            // Becomes false only in the Finished branch, which tells the caller's loop to stop.
            var running = true;

            switch (m_uploadState)
            {
                // The Idle step does no network work. It attaches the handlers and reads the
                // registration type and domain, which select the protocol for every later step.
                case UploadState.Idle:

                    OcpCommandHandlerController.Instance.ConnectionLost += OnOcpConnectionLost;
                    OcaCommandHandlerController.Instance.ConnectionLost += OnOcaConnectionLost;

                    if (m_firmwareUploadManager != null)
                    {
                        m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
                        m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);
                        m_firmwareUploadManager.FailsafeDeviceDiscovered += OnFailsafeDeviceDiscovered;
                        m_firmwareUploadManager.DeviceDiscovered += OnDeviceDiscovered;
                    }

                    m_uploadState = UploadState.Connecting;
                    break;

                // Connect stays in this state until it succeeds or runs out of retries. Each retry
                // costs one caller step.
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

                case UploadState.WaitingForStateOperational:

                    WaitForStateOperational();
                    break;

                // Handlers are detached before Finish, so no late connection-lost or discovery
                // callback changes fields while Finish tears down.
                case UploadState.Finished:

                    OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
                    OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;

                    if (m_firmwareUploadManager != null)
                    {
                        m_firmwareUploadManager.FailsafeDeviceDiscovered -= OnFailsafeDeviceDiscovered;
                        m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;
                    }

                    Finish();
                    running = false;
                    break;
            }

            return running;
        }

        /// <summary>
        /// Must be called before the Idle step. That step alone reads the registration type and
        /// subscribes to discovery events through this manager.
        /// </summary>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }

        #endregion Public methods

        #region Private methods

        /// <summary>
        /// Opens one control session, choosing OCP or OCA by m_registrationType. Success resets the
        /// retry counter, reports Connected and moves to Starting. Any failure leaves the state in
        /// Connecting so the next step tries again, until MAX_RETRIES_CONNECT is used up and the
        /// upload ends as failed.
        /// </summary>
        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope",
             Justification = "Not necessary to dispose object")]
        private void Connect()
        {
            var proceed = true;

            // An empty image counts as a failed attempt, so after the retries it ends the upload
            // rather than sending nothing.
            if (m_data == null || m_data.Length == 0)
            {
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port,
                                            (OmneoComponent) (ushort)ComponentType);
                proceed = false;
            }

            if (proceed)
            {
                // Both OCP registration types use the same OCP connection path. The comparison
                // ignores case, and a null registration type matches neither.
                if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                    "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}",
                                             Secure ? " secure" : "n insecure", HostOrIpAddress, Port);

                    IServiceBrowser serviceBrowser = null;

                    if (m_firmwareUploadManager != null)
                    {
                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                    }

                    // The service browser is passed so the command handler can resolve the host
                    // through discovery. It stays null when there is no upload manager.
                    m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort) Port, Secure,
                                                                                  false, serviceBrowser);

                    if (SessionID.INVALID != m_ocpSessionID)
                    {
                        OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                                 m_ocpSessionID);
                    }
                    else
                    {
                        OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}",
                                                  Secure ? "secure" : "insecure", HostOrIpAddress, Port);
                        proceed = false;
                    }
                }
                else
                    if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType,
                                                                         StringComparison.OrdinalIgnoreCase) ||
                        FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType,
                                                                             StringComparison.OrdinalIgnoreCase))
                    {
                        // Cleared first so a failed connect leaves an Invalid ID, which the later
                        // checks rely on.
                        m_ocaSessionID = OcaSessionID.Invalid;
                        OmneoServiceBrowser serviceBrowser = null;
                        // The default PSK identity is used only when there is no upload manager.
                        // Otherwise the manager's identity replaces it.
                        var defaultPskIdentity = OmneoHostInterface.DefaultPskIdentity;

                        if (m_firmwareUploadManager != null)
                        {
                            serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                            defaultPskIdentity = m_firmwareUploadManager.PskIdentity;
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Firmware manager == NULL");
                        }

                        // The host string is passed twice, once as the address and once in a
                        // second string parameter. The port is narrowed to ushort, and the Secure
                        // flag chooses the secure variant.
                        var connectParams = new Ocp1ConnectParameters(
                                                                      new OcaString(HostOrIpAddress),
                                                                      (OcaUint16) (ushort) Port,
                                                                      SocketNetworkProtocolType.TCP,
                                                                      serviceBrowser,
                                                                      new OcaString(HostOrIpAddress),
                                                                      (OcaBoolean) Secure,
                                                                      new OcaString(defaultPskIdentity));

                        m_ocaSessionID =
                            OcaCommandHandlerController.Instance.Connect(
                                                                         FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO,
                                                                         connectParams);

                        if (OcaSessionID.Invalid != m_ocaSessionID)
                        {
                            OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                                     m_ocaSessionID);
                            
                            m_uploadState = UploadState.Starting;
                        }
                        else if (m_firmwareUploadManager != null)
                        {
                            var foundPort = m_firmwareUploadManager.GetDevicePort(m_hostOrIpAddress);
                            
                            if (foundPort != Port)
                            {
                                OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}",
                                                         HostOrIpAddress, Port, foundPort);
                                
                                Port = foundPort;
                            }

                            proceed = false;
                        }
                        else
                        {
                            proceed = false;
                        }
                    }
                    else
                    {
                        OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType,
                                                  HostOrIpAddress, Port);
                        proceed = false;
                    }
            }

            // proceed is true only if every check above passed. This is the single place that
            // clears the retry counter and moves on.
            if (proceed)
            {
                m_connectRetry = 0;
                NotifyUploadStatus(FirmwareUploadStatus.Connected);
                m_uploadState = UploadState.Starting;
            }
            else
            {
                // With MAX_RETRIES_CONNECT = 5, failures 1 to 5 raise the counter to 5 and the
                // sixth failure sets m_bFailed and Finished.
                if (m_connectRetry < MAX_RETRIES_CONNECT)
                {
                    ++m_connectRetry;
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
            }
        }

        /// <summary>
        /// Prepares the device for update in one step. It creates proxies, starts using the TFTP
        /// server, checks the device state, publishes the image under a per-host name, then takes
        /// the firmware manager lock and asks the device to fetch the file. Each stage runs only if
        /// the previous one succeeded. The method ends in WaitingForStateUpdating or in Finished
        /// with m_bFailed.
        /// </summary>
        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope",
             Justification = "Not necessary to dispose object")]
        private void Start()
        {
            var proceed = true;

            if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                #region Start update for OCP device

                    m_ocpDeviceState = OcpDeviceState.Unknown;

                    OcfHostInterface.LogInfo("Create proxies for {0}:{1} with sessionID: {2}", HostOrIpAddress, Port,
                                             m_ocpSessionID);
                    // The device manager proxy raises StateChanged, which keeps m_ocpDeviceState
                    // current while the upload runs.
                    m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(m_ocpSessionID, true);
                    m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;
                    m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(m_ocpSessionID, false);

                    // The TFTP server is shared. The handlers are attached only after
                    // StartUsingServer succeeds, and m_bTftpServerInUse records that
                    // StopUsingServer must be paired with it later.
                    proceed = TftpServerHelper.StartUsingServer(m_localIPAddress, PROGRESS_INTERVAL_PERCENTAGE);

                    if (proceed)
                    {
                        TftpServerHelper.SessionProgress += OnSessionProgress;
                        TftpServerHelper.SessionFinished += OnSessionFinished;
                        m_bTftpServerInUse = true;
                    }
                    else
                    {
                        OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.",
                                 (OmneoComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                    }

                    if (proceed)
                    {
                        // The device must report NoFirmware or Operational to be updated. A failed
                        // GetState leaves the state Unknown and also stops the upload.
                        var statusReturnCode = m_ocpDeviceManagerProxy.GetState(out OcpDeviceState deviceState);

                        if (statusReturnCode == OcpStatus.OK)
                        {
                            m_ocpDeviceState = deviceState;
                        }

                        if (statusReturnCode != OcpStatus.OK || (!m_ocpDeviceState.HasFlag(OcpDeviceState.NoFirmware) && !m_ocpDeviceState.HasFlag(OcpDeviceState.Operational)))
                        {
                            proceed = false;
                            OcfHostInterface.LogError(
                                "Uploading could not be started for {0} on {1}:{2}. Device state request return code {3} and state {4}",
                                (OmneoComponent)(ushort)ComponentType, HostOrIpAddress, Port, statusReturnCode, m_ocpDeviceState);
                        }
                        else if (statusReturnCode == OcpStatus.OK &&
                                 m_ocpDeviceState.HasFlag(OcpDeviceState.UpdateFailed))
                        {
                            // UpdateFailed alongside an accepted flag does not stop the upload. It
                            // is logged and the update goes on as a recovery attempt.
                            OcfHostInterface.LogWarning("Device {0}:{1} state is {2}. Attempting device recovery",
                                                        HostOrIpAddress, Port, m_ocpDeviceState);
                        }
                    }

                    if (proceed)
                    {
                        // Dots and colons in the host are replaced by underscores. For example,
                        // base "img" with host "a.b:c" gives "img" + "a_b_c" + ".dnt".
                        m_imageFileName = m_baseImageFileName + HostOrIpAddress.Replace('.', '_').Replace(':', '_') +
                                          IMAGE_FILE_NAME_EXTENSION;
                        // A false return from AddData fails the upload. The log line below is
                        // written whatever AddData returned.
                        proceed = TftpServerHelper.AddData(m_imageFileName, m_data);
                        OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
                    }

                    if (proceed)
                    {
                        OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (OmneoComponent) (ushort)ComponentType,
                                                 HostOrIpAddress, Port);

                        // The firmware manager is locked before the update request. If the request
                        // is refused, the lock is dropped again so the device is not left locked.
                        var ocpSetLockStatus = m_ocpFirmwareManagerProxy.Lock();
                        
                        if (ocpSetLockStatus == OcpStatus.OK)
                        {
                            ocpSetLockStatus =
                                m_ocpFirmwareManagerProxy.BeginCAPModuleUpdate(TftpServerHelper.ServerEndPoint,
                                                                               m_imageFileName);
                            if (ocpSetLockStatus != OcpStatus.OK)
                            {
                                m_ocpFirmwareManagerProxy.Unlock();
                            }
                        }
                        else
                        {
                            proceed = false;
                            OcfHostInterface.LogError(
                                                       "Uploading could not be started for {0} on {1}:{2}. FirmwareManager is locked by other controller.",
                                                      (OmneoComponent)(ushort)ComponentType, HostOrIpAddress, Port, ocpSetLockStatus);
                        }
                        
                        // This status holds the result of whichever call failed, Lock or
                        // BeginCAPModuleUpdate, so one check covers both.
                        if (ocpSetLockStatus != OcpStatus.OK)
                        {
                            proceed = false;
                            OcfHostInterface.LogError(
                                "Uploading could not be started for {0} on {1}:{2}. Start request return code {3}",
                                (OmneoComponent) (ushort)ComponentType, HostOrIpAddress, Port, ocpSetLockStatus);
                        }
                    }

                    if (proceed)
                    {
                        m_uploadState = UploadState.WaitingForStateUpdating;
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                    }

                #endregion Start update for OCP device
            }
            else
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType,
                                                                     StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType,
                                                                         StringComparison.OrdinalIgnoreCase))
                {
                    #region Start update for OCA device

                    // The OCA path also needs a subscription, because the device pushes state
                    // changes to a local event handler object instead of through the proxy.
                    m_ocaDeviceState = OcaDeviceState.Unknown;

                    m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);

                    // The handler gets a fresh object number and is added to the root block, so
                    // incoming notifications that target that number reach it.
                    m_ocaDeviceManagerEventHandler = new OcaDeviceManagerEventHandler(
                                                                                      OcaBlock.GetNewObjectNumber(),
                                                                                      (OcaBoolean) false,
                                                                                      new OcaString(
                                                                                          "DeviceManagerEventHandler"));

                    OcaBlock.RootBlock.AddObject(m_ocaDeviceManagerEventHandler);

                    m_ocaDeviceManagerEventHandler.StateChanged += OnOcaDeviceManagerStateChanged;

                    m_ocaSubscriptionManagerProxy = new OcaSubscriptionManagerProxy(m_ocaSessionID);
                    // The device sends notifications to this pair: the local handler's object
                    // number and its OnEvent method.
                    m_method =
                        new OcaMethod(
                            m_ocaDeviceManagerEventHandler.ObjectNumber,
                            OcaEventHandler.OnEventMethodID);
                    // Subscribes to the PropertyChanged event of the remote device manager object
                    // the proxy targets.
                    m_ocaEvent =
                        new OcaEvent(
                            m_ocaDeviceManagerProxy.TargetONo,
                            OcaRootEventHandler.PropertyChangedEventID);

                    // Reliable delivery, an empty context blob and an empty network address with
                    // port 0. This status is overwritten by GetState below without being checked.
                    var statusReturnCode = m_ocaSubscriptionManagerProxy.AddSubscription(
                                        m_ocaEvent,
                                        m_method,
                                        new OcaBlob(new OcaUint8[] { }),
                                        OcaNotificationDeliveryMode.Reliable,
                                        new Ocp1NetworkAddress(
                                            new OcaString(""),
                                            (OcaUint16) (ushort) 0));

                    m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(m_ocaSessionID);

                    proceed = TftpServerHelper.StartUsingServer(m_localIPAddress, PROGRESS_INTERVAL_PERCENTAGE);

                    if (proceed)
                    {
                        TftpServerHelper.SessionProgress += OnSessionProgress;
                        TftpServerHelper.SessionFinished += OnSessionFinished;
                        m_bTftpServerInUse = true;
                    }
                    else
                    {
                        OcfHostInterface.LogError(
                            "Uploading could not be started for {0} on {1}:{2}. TFTP server not available.",
                            (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                    }

                    if (proceed)
                    {
                        statusReturnCode = m_ocaDeviceManagerProxy.GetState(out OcaDeviceState deviceState);

                        if (statusReturnCode == OcaStatus.OK)
                        {
                            m_ocaDeviceState = deviceState;
                        }

                        // Each flag is tested by masking and comparing with the flag value. OCA
                        // also accepts MissingFirmware, which the OCP path does not check.
                        var bNoFirmware = ((ushort) (m_ocaDeviceState & OcaDeviceState.NoFirmware) ==
                                           (ushort) OcaDeviceState.NoFirmware);
                        var bMissingFirmware = ((ushort) (m_ocaDeviceState & OcaDeviceState.MissingFirmware) ==
                                                (ushort) OcaDeviceState.MissingFirmware);
                        var bOperational = ((ushort) (m_ocaDeviceState & OcaDeviceState.Operational) ==
                                            (ushort) OcaDeviceState.Operational);

                        // The && binds tighter than ||, so the upload stops when GetState failed
                        // or when none of NoFirmware, MissingFirmware and Operational is set.
                        if (statusReturnCode != OcaStatus.OK || !bNoFirmware && !bMissingFirmware && !bOperational)
                        {
                            proceed = false;
                            OcfHostInterface.LogError(
                                                      "Uploading could not be started for {0} on {1}:{2}. Device state request return code {3} and state {4}",
                                                      (OmneoComponent)(ushort)ComponentType,
                                                      HostOrIpAddress, Port, statusReturnCode, m_ocaDeviceState);
                        }
                        else
                        {
                            bool bUpdateFailed = ((ushort)(m_ocaDeviceState & OcaDeviceState.UpdateFailed) ==
                                                (ushort)OcaDeviceState.UpdateFailed);

                            if (statusReturnCode == OcaStatus.OK && bUpdateFailed)
                            {
                                OcfHostInterface.LogWarning("Device {0}:{1} state is {2}. Attempting device recovery",
                                                         HostOrIpAddress, Port, m_ocaDeviceState);
                            }
                        }
                    }

                    if (proceed)
                    {
                        m_imageFileName = m_baseImageFileName + HostOrIpAddress.Replace('.', '_').Replace(':', '_') +
                                          IMAGE_FILE_NAME_EXTENSION;
                        proceed = TftpServerHelper.AddData(m_imageFileName, m_data);
                        OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
                    }

                    if (proceed)
                    {
                        OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}",
                                                 (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                        
                        // The device is told where to fetch the image: the address and port of the
                        // TFTP server's endpoint, plus the per-host file name.
                        var ocaTftpPort = (OcaUint16)(ushort)TftpServerHelper.ServerEndPoint.Port;
                        var ocaHost = new OcaString(TftpServerHelper.ServerEndPoint.Address.ToString());
                        var ocaNetworkAddress = new Ocp1NetworkAddress(ocaHost, ocaTftpPort);
                        var ocaTftpFilename = new OcaString(m_imageFileName);

                        var ocaSetLockStatus = m_ocaFirmwareManagerProxy.Lock();
                        if (ocaSetLockStatus == OcaStatus.OK)
                        {
                            // If the passive component update request is refused, the lock just
                            // taken is released before the shared check below fails the upload.
                            ocaSetLockStatus =
                                m_ocaFirmwareManagerProxy.BeginPassiveComponentUpdate(
                                                                                      (OcaComponent)
                                                                                      (ushort)ComponentType,
                                                                                      ocaNetworkAddress,
                                                                                      ocaTftpFilename);
                            if (ocaSetLockStatus != OcaStatus.OK)
                            {
                                m_ocaFirmwareManagerProxy.Unlock();
                            }
                        }
                        else
                        {
                            proceed = false;
                            OcfHostInterface.LogError(
                                                      "Uploading could not be started for {0} on {1}:{2}. FirmwareManager locked by other controller",
                                                      (OmneoComponent)(ushort)ComponentType,
                                                      HostOrIpAddress, Port, ocaSetLockStatus);
                        }
                        if (ocaSetLockStatus != OcaStatus.OK)
                        {
                            proceed = false;
                            OcfHostInterface.LogError(
                                "Uploading could not be started for {0} on {1}:{2}. Start request return code {3}",
                                (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port, ocaSetLockStatus);
                        }
                    }

                    if (proceed)
                    {
                        m_uploadState = UploadState.WaitingForStateUpdating;
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                    }

                    #endregion Start update for OCA device
                }

                else
                {
                    #region Don't do anything if the registration type is unknown

                    // Reached when the registration type changed after Connect to one that neither
                    // branch knows.
                    OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType,
                                              HostOrIpAddress, Port);

                        m_bFailed = true;
                    m_uploadState = UploadState.Finished;

                    #endregion Don't do anything if the registration type is unknown
                }
        }

        /// <summary>
        /// Runs on the proxy's event thread. It accepts only states for the current OCP session, so
        /// events from an old session after a reconnect are ignored.
        /// </summary>
        private void OnOcpDeviceStateChanged(object sender, OcpDeviceManagerProxy.StateChangedEventArgs e)
        {
            OcfHostInterface.LogInfo("OCP State change event received from {0} for session {1} state {2}",
                                    HostOrIpAddress, e.SessionID, e.State);

            if (m_ocpSessionID == e.SessionID)
            {
                m_ocpDeviceState = e.State;
            }
            else
            {
                // Mismatches are logged only while a session is open. Events that arrive during a
                // reconnect gap are dropped without a warning.
                if (SessionID.INVALID != m_ocpSessionID)
                {
                    OcfHostInterface.LogWarning("OCP State change received from {0} for session {1} where {2} expected",
                                                HostOrIpAddress, e.SessionID, m_ocpSessionID);
                }
            }
        }

        /// <summary>
        /// Same filtering as the OCP handler, for notifications delivered through the local OCA
        /// event handler object.
        /// </summary>
        private void OnOcaDeviceManagerStateChanged(object sender, OcaDeviceManagerStateChangedEventArgs e)
        {
            OcfHostInterface.LogInfo("OCA State change event received from {0} for session {1} state {2}",
                                    HostOrIpAddress, e.SessionID, e.DeviceState);

            if (m_ocaSessionID == e.SessionID)
            {
                m_ocaDeviceState = e.DeviceState;
            }
            else
            {
                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                    OcfHostInterface.LogWarning("OCA State change received from {0} for session {1} where {2} expected",
                                                HostOrIpAddress, e.SessionID, m_ocaSessionID);
                }
            }
        }

        /// <summary>
        /// Collects every OCP response handle under a lock on the list. WaitForStateOperational
        /// looks for the unlock handle in this list.
        /// </summary>
        private void OnOcpResponseReceived(object sender, Ixdalin.CAP.OCP.ResponseReceivedEventArgs e)
        {
            var wasLocked = false;
            try
            {
                // Monitor.Enter with ref wasLocked makes sure Exit runs in finally only if the
                // lock was actually taken.
                Monitor.Enter(m_receivedOcpResponses, ref wasLocked);
                {
                    m_receivedOcpResponses.Add(e.Handle);
                }
            }
            finally
            {
                if (wasLocked)
                {
                    Monitor.Exit(m_receivedOcpResponses);
                }
            }
        }

        /// <summary>
        /// OCA counterpart of OnOcpResponseReceived. It is attached to the firmware manager proxy's
        /// ResponseReceived only while an unlock request is outstanding.
        /// </summary>
        private void OnOcaResponseReceived(object sender, Oca.Occ.Proxies.ResponseReceivedEventArgs e)
        {
            var wasLocked = false;
            try
            {
                Monitor.Enter(m_receivedOcaResponses, ref wasLocked);
                {
                    m_receivedOcaResponses.Add(e.Handle);
                }
            }
            finally
            {
                if (wasLocked)
                {
                    Monitor.Exit(m_receivedOcaResponses);
                }
            }
        }

        /// <summary>
        /// Polls the device every step, sleeping 500 ms between polls, until it reports Updating.
        /// It then moves to WaitingForAllDataSent. A dead session or more than 30 s since the first
        /// call ends the upload as failed. A failed GetState only logs and keeps waiting.
        /// </summary>
        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope",
             Justification = "Not necessary to dispose the object")]
        private void WaitForStateUpdating()
        {
            if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                #region Ocp wait for OCP state

                // The clock starts on the first call into this state. Later steps measure against
                // that time.
                if (DateTime.MinValue == m_startWaitUpdatingTime)
                {
                    m_startWaitUpdatingTime = DateTime.Now;
                }

                var now = DateTime.Now;

                // A session marked invalid by OnOcpConnectionLost fails at once instead of waiting
                // out the 30 s.
                if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID) &&
                    (now - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
                    {
                        var getStateStatus = m_ocpDeviceManagerProxy.GetState(out OcpDeviceState tmpState);

                        if (getStateStatus == OcpStatus.OK)
                        {
                            m_ocpDeviceState = tmpState;

                            // For OCP, the Updating flag alone is enough. The OCA branch also
                            // requires UpdateFailed to be clear.
                            if (m_ocpDeviceState.HasFlag(OcpDeviceState.Updating))
                            {
                                OcfHostInterface.LogInfo("Device state on {0}:{1} now {2}", HostOrIpAddress, Port,
                                                         m_ocpDeviceState);
                                m_uploadState = UploadState.WaitingForAllDataSent;
                            }
                        }
                        else
                        {
                            OcfHostInterface.LogWarning("Getting device state on {0} failed with {1}", HostOrIpAddress,
                                                        getStateStatus);
                        }

                        // The sleep is skipped on the step that moves on, so WaitForAllDataSent
                        // starts without delay.
                        if (UploadState.WaitingForAllDataSent != m_uploadState)
                        {
                            Thread.Sleep(500);
                        }
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError(
                            "Device not in updating state to upload {0} on {1}:{2}, state is {3} for session {4}",
                            (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port, m_ocpDeviceState,
                            m_ocpSessionID);
                    }

                #endregion Wait for OCP state
            }
            else
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType,
                                                                     StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType,
                                                                         StringComparison.OrdinalIgnoreCase))
                {
                    #region Ocp wait for OCA state

                    if (DateTime.MinValue == m_startWaitUpdatingTime)
                    {
                        m_startWaitUpdatingTime = DateTime.Now;
                    }

                    var now = DateTime.Now;

                    // The OCA controller returns its own boolean type, which is cast to bool
                    // before the timeout check.
                    if ((bool)OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID) &&
                        (now - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
                        {
                            var getStateStatus = m_ocaDeviceManagerProxy.GetState(out OcaDeviceState tmpState);

                            if (getStateStatus == OcaStatus.OK)
                            {
                                m_ocaDeviceState = tmpState;

                                // Both flags are masked out of the state. For example, Updating
                                // plus UpdateFailed keeps waiting, and Updating alone moves on.
                                if (((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.Updating) ==
                                    (ushort)OcaDeviceState.Updating
                                    && ((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.UpdateFailed) !=
                                           (ushort)OcaDeviceState.UpdateFailed)
                                {
                                    OcfHostInterface.LogInfo("Device state on {0}:{1} now {2}", HostOrIpAddress, Port,
                                                             m_ocaDeviceState);
                                    m_uploadState = UploadState.WaitingForAllDataSent;
                                }
                            }
                            else
                            {
                                OcfHostInterface.LogWarning("Getting device state on {0} failed with {1}",
                                                            HostOrIpAddress, getStateStatus);
                            }

                            if (UploadState.WaitingForAllDataSent != m_uploadState)
                            {
                                Thread.Sleep(500);
                            }
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError(
                                "Device not in updating state to upload {0} on {1}:{2}",
                                (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                        }

                    #endregion Wait for OCA state
                }
                else
                {
                    OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType,
                                              HostOrIpAddress, Port);

                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
        }

        /// <summary>
        /// Waits for the TFTP session of this image to end, at most 10 s per step and 300 s overall
        /// from the first call. A successful transfer moves to WaitingForStateOperational, and any
        /// other finished state fails. While no signal has come, each step checks whether the
        /// device reports UpdateFailed or the session was lost.
        /// </summary>
        private void WaitForAllDataSent()
        {
            // MinValue marks the first call. The transfer clock starts here and is never reset.
            if (DateTime.MinValue == m_startTransferTime)
            {
                m_startTransferTime = DateTime.Now;
            }

            var now = DateTime.Now;

            if ((now - m_startTransferTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
            {
                // The 10 s wait keeps each step bounded so the caller's loop and the failure
                // checks below still run during long transfers.
                if (m_dataTransferFinished.WaitOne(10000))
                {
                    if (m_dataTransferFinishedState == TftpFinishedEventArgs.TftpFinishedState.Success)
                    {
                        m_uploadState = UploadState.WaitingForStateOperational;

                        OcfHostInterface.LogInfo("Sending data finished to upload {0} on {1}:{2}",
                               (OmneoComponent)(ushort)ComponentType, HostOrIpAddress, Port);
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError(
                                                  "Sending data finished to upload {0} on {1}:{2} with error code {3}",
                            (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port,
                                                  m_dataTransferFinishedState);
                    }
                }
                else
                {
                    if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                        "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
                    {
                        // Both values may be set from other threads: the state by
                        // OnOcpDeviceStateChanged and the session by OnOcpConnectionLost. Either
                        // one ends the wait early.
                        if (m_ocpDeviceState.HasFlag(OcpDeviceState.UpdateFailed) ||
                            SessionID.INVALID == m_ocpSessionID)
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogInfo("TFTP upload failed, device state on {0}:{1} now {2} session {3}",
                                                     HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
                        }
                    }
                    else
                        if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType,
                                                                             StringComparison.OrdinalIgnoreCase) ||
                            FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType,
                                                                                 StringComparison.OrdinalIgnoreCase))
                        {
                            // Same early-exit rule for OCA, using the UpdateFailed bit and a
                            // session that OnOcaConnectionLost has invalidated.
                            if (((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.UpdateFailed) ==
                                    (ushort)OcaDeviceState.UpdateFailed ||
                                OcaSessionID.Invalid == m_ocaSessionID)
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogInfo(
                                    "TFTP upload failed, device state on {0}:{1} now {2} session {3}", HostOrIpAddress,
                                    Port, m_ocaDeviceState, m_ocaSessionID);
                            }
                        }
                }
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Data not sent in time to upload {0} on {1}:{2}",
                                          (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
            }
        }

        /// <summary>
        /// Waits for the device to leave Updating after the transfer, then releases the firmware
        /// manager lock through an asynchronous BeginUnlock and EndUnlock pair. With no unlock
        /// outstanding, it checks the event-driven state or polls, and reconnects if the session
        /// died. With an unlock outstanding, it waits up to 90 s for the matching response. The
        /// upload ends in Finished when the response arrives, the device reports UpdateFailed, it
        /// enters failsafe, or 300 s pass since the Updating wait began.
        /// </summary>
        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope",
             Justification = "Not necessary to dispose object")]
        private void WaitForStateOperational()
        {
            var now = DateTime.Now;

            // Measured from m_startWaitUpdatingTime, not from the end of the transfer, so the 300
            // s cover the Updating wait, the transfer and installation together.
            var timeSinceStart = (now - m_startWaitUpdatingTime).TotalMilliseconds;

            // Progress goes from 30 toward 100 as time passes. After 300 s no further value is
            // reported.
            if (timeSinceStart <= WAIT_OPERATIONAL_TIME_OUT)
                NotifyUploadProgress(
                    ProgressCalculator.CalculateAsymptoticProgress(DATA_TRANSPORT_PROGRESS_PART, 70d, timeSinceStart,
                                                                   WAIT_OPERATIONAL_TIME_OUT));

            // The failsafe flag is checked before any protocol work, so a device found in failsafe
            // mode fails the upload even if its state polls look fine.
            if (m_bFailSafe)
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
                OcfHostInterface.LogError("Device {0}:{1} has fallen into failsafe mode during upload of {2}",
                                          HostOrIpAddress, Port, (OmneoComponent) (ushort) ComponentType);
                // Cleared after use so a later upload on the same instance does not see an old
                // failsafe report.
                m_bFailSafe = false;
                return;
            }

            if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                "_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                #region Ocp wait for OCP state

                // Set when either the event-driven state or an active poll shows the device is no
                // longer Updating. That is the trigger for starting the unlock below.
                var gotEventAndDeviceOperational = false;

                if (DateTime.MinValue == m_startCommandTime)
                {
                    // Not yet tried to send the unlock command, wait for device state operational

                    if ((now - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
                    {
                        // Pushed state is used only after a poll has succeeded once, so a state
                        // left over from before the transfer cannot start the unlock.
                        if (m_bTrustEvents)
                        {
                            if (m_ocpDeviceState.HasFlag(
                                OcpDeviceState.UpdateFailed))
                            {
                                m_bFailed = true;
                                m_uploadState = UploadState.Finished;
                                OcfHostInterface.LogInfo(
                                    "Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})",
                                    HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
                            }
                            else if (!m_ocpDeviceState.HasFlag(OcpDeviceState.Updating))
                            {
                                OcfHostInterface.LogInfo("EVENT: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress,
                                                         Port, m_ocpDeviceState);
                                gotEventAndDeviceOperational = true;
                            }
                        }

                        // When events gave no answer, the device is asked directly, but only if
                        // the session is still registered with the controller.
                        if (!gotEventAndDeviceOperational)
                        {
                            if (SessionID.INVALID != m_ocpSessionID &&
                                OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                            {
                                var getStateStatus = m_ocpDeviceManagerProxy.GetState(out OcpDeviceState deviceState);
                                if (getStateStatus == OcpStatus.OK)
                                {
                                    m_ocpDeviceState = deviceState;
                                    // A successful poll shows the session works, so from the next
                                    // step the state kept by StateChanged is trusted before
                                    // polling again.
                                    m_bTrustEvents = true;
                                    if (m_ocpDeviceState.HasFlag(
                                        OcpDeviceState.UpdateFailed))
                                    {
                                        m_bFailed = true;
                                        m_uploadState = UploadState.Finished;
                                        OcfHostInterface.LogInfo(
                                            "Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})",
                                            HostOrIpAddress, Port, m_ocpDeviceState, m_ocpSessionID);
                                    }
                                    else if (!m_ocpDeviceState.HasFlag(OcpDeviceState.Updating))
                                    {
                                        OcfHostInterface.LogInfo("ACTIVE: OcpDevice state on {0}:{1} now {2}",
                                                                 HostOrIpAddress, Port, m_ocpDeviceState);
                                        gotEventAndDeviceOperational = true;
                                    }
                                }

                                // A poll that finds the device still Updating sleeps 500 ms, which
                                // paces the caller's loop.
                                if (!gotEventAndDeviceOperational)
                                {
                                    Thread.Sleep(500);
                                }
                            }
                            else
                            {
                                // The session is gone, so the old proxies are released and the
                                // session is disconnected before a fresh connection is made.
                                // Proxies are only rebuilt if that connection succeeds.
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

                                if (SessionID.INVALID != m_ocpSessionID)
                                {
                                    OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                                    OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress,
                                                             Port, m_ocpSessionID);
                                    m_ocpSessionID = SessionID.INVALID;
                                }

                                // No connect retry limit applies here. Each step with a dead
                                // session tries once more, and the 300 s timeout is the only
                                // bound.
                                OcfHostInterface.LogInfo("Connection lost, trying to make a{0} connection to {1}:{2}",
                                                         Secure ? " secure" : "n insecure", HostOrIpAddress, Port);

                                IServiceBrowser serviceBrowser = null;
                                if (m_firmwareUploadManager != null)
                                {
                                    serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
                                }

                                // When the connection fails, the proxies stay null. The session
                                // check above keeps the next step from polling through them and
                                // sends it back here.
                                m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress,
                                                                                              (ushort) Port, Secure,
                                                                                              false, serviceBrowser);

                                if (SessionID.INVALID != m_ocpSessionID)
                                {
                                    OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress,
                                                             Port, m_ocpSessionID);
                                    m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(m_ocpSessionID, true);
                                    m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;
                                    m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(m_ocpSessionID, false);
                                }
                                else
                                {
                                    OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}",
                                                              Secure ? "secure" : "insecure", HostOrIpAddress, Port);
                                }
                            }
                        }
                    }
                    else
                    {
                        // The early return skips the unlock block, because the device never
                        // reported leaving Updating.
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError(
                            "Device not in operational state in time after upload {0} on {1}:{2}",
                            (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                        return;
                    }
                }
                else
                {
                    // The unlock response is awaited only while the session is valid and less than
                    // 90 s have passed. Otherwise control falls to the timeout code below.
                    if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
                        if ((now - m_startCommandTime).TotalMilliseconds <= 90000)
                        {
                            // Taken on the same list object that OnOcpResponseReceived locks. The
                            // lock is released before EndUnlock so the network call does not hold
                            // it.
                            Monitor.Enter(m_receivedOcpResponses);
                            if (m_receivedOcpResponses.Contains(m_ocpCommandHandle))
                            {
                                m_receivedOcpResponses.Clear();
                                Monitor.Exit(m_receivedOcpResponses);
                                // EndUnlock collects the result of the request started with
                                // BeginUnlock. A non-OK result marks the upload failed, but it
                                // still moves to Finished.
                                var retVal = m_ocpFirmwareManagerProxy.EndUnlock(m_ocpCommandHandle);
                                if (retVal != OcpStatus.OK)
                                {
                                    m_bFailed = true;
                                    OcfHostInterface.LogInfo("Failed to unlock, response {0} for {1} on {2}:{3}", retVal,
                                                             (OmneoComponent) (ushort) ComponentType, HostOrIpAddress,
                                                             Port);
                                }
                                else
                                {
                                    OcfHostInterface.LogInfo("Did unlock (response {0}) for {1} on {2}:{3}", retVal,
                                                             (OmneoComponent) (ushort) ComponentType, HostOrIpAddress,
                                                             Port);
                                }

                                // The response handler is detached once the answer is in, so later
                                // responses are no longer collected.
                                OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                                m_startCommandTime = DateTime.MinValue;
                                m_uploadState = UploadState.Finished;
                                return;
                            }
                            else
                            {
                                Monitor.Exit(m_receivedOcpResponses);
                                return;
                            }
                        }

                    // After a timeout, m_startCommandTime goes back to MinValue and the state
                    // stays the same. The next step takes the no-unlock-outstanding path again and
                    // may send a new unlock.
                    OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}",
                                              (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                    OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                    m_startCommandTime = DateTime.MinValue;
                    return;
                }

                // Unlock is started on the same step that found the device out of Updating. Its
                // response is then collected on later steps.
                if (gotEventAndDeviceOperational)
                {
                    // Start unlock
                    OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                    OcpCommandHandlerController.Instance.ResponseReceived += OnOcpResponseReceived;
                    m_startCommandTime = DateTime.Now;
                    // The handle comes back through the out parameter and becomes the key looked
                    // for in m_receivedOcpResponses.
                    var beginRetVal = m_ocpFirmwareManagerProxy.BeginUnlock(out m_ocpCommandHandle, IntPtr.Zero);
                    // If the request cannot be sent, the handler is detached and the timer
                    // cleared. m_bTrustEvents is reset so the next step checks the device actively
                    // before trying again.
                    if (!beginRetVal)
                    {
                        OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
                        m_startCommandTime = DateTime.MinValue;
                        OcfHostInterface.LogWarning(
                            "ACTIVE: Unable to unlock OcpFirmwareManager with session {0} on {1}:{2} device state now {3}",
                            m_ocpSessionID, HostOrIpAddress, Port, m_ocpDeviceState);
                        m_bTrustEvents = false;
                    }
                }

                #endregion Wait for OCP state
            }
            else
                if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType,
                                                                     StringComparison.OrdinalIgnoreCase) ||
                    FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType,
                                                                         StringComparison.OrdinalIgnoreCase))
                {
                    #region Ocp wait for OCA state

                    // OCA version of the same flow. Here the response handler is attached to the
                    // firmware manager proxy instead of the command handler controller.
                    if (DateTime.MinValue == m_startCommandTime)
                    {
                        // Not yet tried to send the unlock command, wait for device state operational

                        if ((now - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
                        {
                            var gotEventAndDeviceOperational = false;

                            // Unlike the OCP branch, the 300 s check and this trust check are
                            // inside the same block. The UpdateFailed and not-Updating bits are
                            // tested by masking.
                            if (m_bTrustEvents)
                            {
                                if (((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.UpdateFailed) == (ushort)OcaDeviceState.UpdateFailed)
                                {
                                    m_bFailed = true;
                                    m_uploadState = UploadState.Finished;
                                    OcfHostInterface.LogInfo(
                                        "Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})",
                                        HostOrIpAddress, Port, m_ocaDeviceState, m_ocaSessionID);
                                }
                                else if (((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.Updating) != (ushort)OcaDeviceState.Updating)
                                {
                                    OcfHostInterface.LogInfo("EVENT: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress,
                                                             Port, m_ocaDeviceState);
                                    gotEventAndDeviceOperational = true;
                                }
                            }

                            if (!gotEventAndDeviceOperational)
                            {
                                // Polls only while the OCA session is both valid locally and still
                                // known to the controller.
                                if (OcaSessionID.Invalid != m_ocaSessionID &&
                                    (bool)OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                                {
                                    var getStateStatus = m_ocaDeviceManagerProxy.GetState(out OcaDeviceState deviceState);
                                    if (getStateStatus == OcaStatus.OK)
                                    {
                                        m_ocaDeviceState = deviceState;
                                        m_bTrustEvents = true;
                                        if (((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.UpdateFailed) ==
                                            (ushort)OcaDeviceState.UpdateFailed)
                                        {
                                            m_bFailed = true;
                                            m_uploadState = UploadState.Finished;
                                            OcfHostInterface.LogInfo(
                                                "Wait for state Operational failed, device is in error (state on {0}:{1} now {2} session {3})",
                                                HostOrIpAddress, Port, m_ocaDeviceState, m_ocaSessionID);
                                        }
                                        else
                                            if (((ushort)m_ocaDeviceState & (ushort)OcaDeviceState.Updating) !=
                                                (ushort)OcaDeviceState.Updating)
                                            {
                                                OcfHostInterface.LogInfo("ACTIVE: OcaDevice state on {0}:{1} now {2}",
                                                                         HostOrIpAddress, Port, m_ocaDeviceState);
                                                gotEventAndDeviceOperational = true;
                                            }
                                    }

                                    if (!gotEventAndDeviceOperational)
                                    {
                                        Thread.Sleep(500);
                                    }
                                }
                                else
                                {
                                    // Reconnect teardown also removes the local event handler
                                    // object from the root block, so the rebuilt one can be
                                    // registered with a new object number.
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

                                    if (m_ocaDeviceManagerEventHandler != null)
                                    {
                                        OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);

                                        m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;

                                        m_ocaDeviceManagerEventHandler.Dispose();
                                        m_ocaDeviceManagerEventHandler = null;
                                    }

                                    if (m_ocaSubscriptionManagerProxy != null)
                                    {
                                        m_ocaSubscriptionManagerProxy.Dispose();
                                        m_ocaSubscriptionManagerProxy = null;
                                    }

                                    // The subscription proxy is disposed above without
                                    // RemoveSubscription, because the session it belonged to is
                                    // being dropped.
                                    if (OcaSessionID.Invalid != m_ocaSessionID)
                                    {
                                        OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                                        OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})",
                                                                 HostOrIpAddress, Port, m_ocaSessionID);
                                        m_ocaSessionID = OcaSessionID.Invalid;
                                    }

                                    OcfHostInterface.LogInfo(
                                        "OcaConnection lost, trying to make a{0} connection to {1}:{2}",
                                        Secure ? " secure" : "n insecure", HostOrIpAddress, Port);

                                    OmneoServiceBrowser serviceBrowser = null;
                                    var defaultPskIdentity = OmneoHostInterface.DefaultPskIdentity;
                                    if (m_firmwareUploadManager != null)
                                    {
                                        serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                                        defaultPskIdentity = m_firmwareUploadManager.PskIdentity;
                                    }
                                    else
                                    {
                                        OcfHostInterface.LogWarning("Firmware manager == NULL");
                                    }

                                    // Built the same way as in Connect, with the manager's PSK
                                    // identity replacing the default one when a manager is set.
                                    var connectParams = new Ocp1ConnectParameters(
                                                                                  new OcaString(HostOrIpAddress),
                                                                                  (OcaUint16) (ushort) Port,
                                                                                  SocketNetworkProtocolType.TCP,
                                                                                  serviceBrowser,
                                                                                  new OcaString(HostOrIpAddress),
                                                                                  (OcaBoolean) Secure,
                                                                                  new OcaString(defaultPskIdentity));

                                    m_ocaSessionID =
                                        OcaCommandHandlerController.Instance.Connect(
                                                                                     FirmwareUploadManagerHelpers.
                                                                                         FWUT_OCA_NETWORK_ONO,
                                                                                     connectParams);

                                    if (OcaSessionID.Invalid != m_ocaSessionID)
                                    {
                                        OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress,
                                                                 Port, m_ocaSessionID);
                                        // A successful reconnect rebuilds the full OCA set: device
                                        // proxy, local event handler, subscription and firmware
                                        // proxy. This mirrors Start, so state notifications resume
                                        // on the new session.
                                        m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);
                                        m_ocaDeviceManagerEventHandler = new OcaDeviceManagerEventHandler(
                                                                                                          OcaBlock.
                                                                                                              GetNewObjectNumber
                                                                                                              (),
                                                                                                          (OcaBoolean)
                                                                                                              false,
                                                                                                          new
                                                                                                              OcaString
                                                                                                              (
                                                                                                                  "DeviceManagerEventHandler"));

                                        OcaBlock.RootBlock.AddObject(m_ocaDeviceManagerEventHandler);

                                        m_ocaDeviceManagerEventHandler.StateChanged += OnOcaDeviceManagerStateChanged;

                                        m_ocaSubscriptionManagerProxy = new OcaSubscriptionManagerProxy(m_ocaSessionID);
                                        m_method =
                                            new OcaMethod(m_ocaDeviceManagerEventHandler.ObjectNumber,
                                                                OcaEventHandler.OnEventMethodID);
                                        m_ocaEvent =
                                            new OcaEvent(m_ocaDeviceManagerProxy.TargetONo,
                                                                OcaRootEventHandler.PropertyChangedEventID);
                                        // A failed subscription is logged but not fatal. Active
                                        // polling in later steps still sees state changes.
                                        var retVal = m_ocaSubscriptionManagerProxy.AddSubscription(
                                            m_ocaEvent,
                                                m_method,
                                                new OcaBlob(new OcaUint8[] { }),
                                                OcaNotificationDeliveryMode.Reliable,
                                                new Ocp1NetworkAddress(
                                                    new OcaString(""),
                                                (OcaUint16) (ushort) 0));
                                        if (retVal != OcaStatus.OK)
                                        {
                                            OcfHostInterface.LogError(
                                                "Failed to add device manager property changed event subscription. Result {0}",
                                                retVal);
                                        }

                                        m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(m_ocaSessionID);
                                    }
                                    else
                                    {
                                        OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}",
                                                                  Secure ? "secure" : "insecure", HostOrIpAddress,
                                                                  Port);
                                    }
                                }
                            }

                            // Unlock is sent as soon as the device is out of Updating. The state
                            // then stays here while the 90 s wait for the response runs on later
                            // steps.
                            if (gotEventAndDeviceOperational)
                            {
                                // Start unlock
                                m_ocaFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;
                                m_startCommandTime = DateTime.Now;
                                // The handler is attached before the request is sent, so a fast
                                // response is not missed.
                                var beginRetVal = (bool)m_ocaFirmwareManagerProxy.BeginUnlock(out m_ocaCommandHandle,
                                                                                            IntPtr.Zero);
                                // On a send failure, the timer is cleared and event trust dropped
                                // so the next step polls again before retrying.
                                if (!beginRetVal)
                                {
                                    m_startCommandTime = DateTime.MinValue;
                                    OcfHostInterface.LogWarning(
                                        "ACTIVE: Unable to unlock OcaFirmwareManager with session {0} on {1}:{2} device state now {3}",
                                        m_ocaSessionID, HostOrIpAddress, Port, m_ocaDeviceState);
                                    m_bTrustEvents = false;
                                }
                            }
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError(
                                "Device not in operational state in time after upload {0} on {1}:{2}",
                                (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                        }
                    }
                    else
                    {
                        // Same 90 s response window as the OCP path. A lost session or expired
                        // window falls through to the timeout code below.
                        if ((bool)OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                            if ((now - m_startCommandTime).TotalMilliseconds <= 90000)
                            {
                                Monitor.Enter(m_receivedOcaResponses);
                                if (m_receivedOcaResponses.Contains(m_ocaCommandHandle))
                                {
                                    m_receivedOcaResponses.Clear(); // No need to keep replies
                                    Monitor.Exit(m_receivedOcaResponses);
                                    // The result is logged whether or not it is OK. Only non-OK
                                    // results are handled further below.
                                    var endUnlock = m_ocaFirmwareManagerProxy.EndUnlock(m_ocaCommandHandle);
                                    OcfHostInterface.LogInfo("End unlock response {0} for {1} on {2}:{3}", endUnlock,
                                                             (OmneoComponent) (ushort) ComponentType, HostOrIpAddress,
                                                             Port);
                                    if (endUnlock != OcaStatus.OK)
                                    {
                                        // A Locked result starts a recovery sequence: wait, take
                                        // the lock again, then release it. Only a failed release
                                        // marks the upload failed; a failed re-lock is just
                                        // logged.
                                        if (endUnlock == OcaStatus.Locked)
                                        {
                                            // Get back lock and release unlock lock
                                            Thread.Sleep(90000);
                                            // Blocks the caller's thread for 90 s inside a single
                                            // step before the lock is taken again.
                                            var relockStatus = m_ocaFirmwareManagerProxy.Lock();
                                            OcfHostInterface.LogWarning(
                                                "Re-aquire lock response {0} for {1} on {2}:{3}", relockStatus,
                                                (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                                            if (relockStatus == OcaStatus.OK)
                                            {
                                                var unlockStatus = m_ocaFirmwareManagerProxy.Unlock();
                                                OcfHostInterface.LogWarning(
                                                    "Drop lock response {0} for {1} on {2}:{3}", unlockStatus,
                                                    (OmneoComponent) (ushort) ComponentType, HostOrIpAddress,
                                                    Port);

                                                if (unlockStatus != OcaStatus.OK)
                                                {
                                                    m_bFailed = true;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Any non-OK result other than Locked fails the
                                            // upload.
                                            m_bFailed = true;
                                        }
                                    }

                                    // The handler is detached here on the success path. The
                                    // timeout path below leaves it attached.
                                    m_ocaFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                                    m_startCommandTime = DateTime.MinValue;
                                    m_uploadState = UploadState.Finished;
                                    return;
                                }
                                else
                                {
                                    Monitor.Exit(m_receivedOcaResponses);
                                    return;
                                }
                            }

                        // As in the OCP branch, a timeout only resets m_startCommandTime. The next
                        // step goes back to waiting for the state and may send the unlock again.
                        OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}",
                                                  (OmneoComponent) (ushort) ComponentType, HostOrIpAddress, Port);
                        m_startCommandTime = DateTime.MinValue;
                        return;
                    }

                    #endregion Wait for OCA state
                }
                else
                {
                    // Reached when the registration type changed, through OnDeviceDiscovered, to
                    // one neither branch knows.
                    OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType,
                                              HostOrIpAddress, Port);

                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
        }

        /// <summary>
        /// Runs once from the Finished step. It undoes whatever Start and the waits set up, then
        /// reports the outcome. Every release is checked, so this works after a failure at any
        /// stage, including before Start ran.
        /// </summary>
        private void Finish()
        {
            // Removing the image first means a device that retries the download no longer finds
            // the file.
            if (m_imageFileName != null)
            {
                TftpServerHelper.RemoveData(m_imageFileName);
                OcfHostInterface.LogInfo("Removed file '{0}' from TFTP server", m_imageFileName);
                m_imageFileName = null;
            }

            // StopUsingServer pairs with the single successful StartUsingServer call recorded by
            // m_bTftpServerInUse.
            if (m_bTftpServerInUse)
            {
                TftpServerHelper.SessionFinished -= OnSessionFinished;
                TftpServerHelper.SessionProgress -= OnSessionProgress;
                TftpServerHelper.StopUsingServer();
                m_bTftpServerInUse = false;
            }

            // Detached unconditionally, since an OCP unlock attempt may have left it attached.
            // Removing a handler that is not attached does nothing.
            OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;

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

            if (m_ocaDeviceManagerEventHandler != null)
            {
                OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);
                m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;
                m_ocaDeviceManagerEventHandler.Dispose();
                m_ocaDeviceManagerEventHandler = null;
            }

            // Removing the subscription needs a live OCA session, so it is skipped once the
            // session is invalid. The proxy is disposed in either case.
            if (m_ocaSubscriptionManagerProxy != null)
            {
                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                    m_ocaSubscriptionManagerProxy.RemoveSubscription(m_ocaEvent, m_method);
                }

                m_ocaSubscriptionManagerProxy.Dispose();
                m_ocaSubscriptionManagerProxy = null;
            }

            if (SessionID.INVALID != m_ocpSessionID)
            {
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                         m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }

            if (OcaSessionID.Invalid != m_ocaSessionID)
            {
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                         m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }

            // Progress 100 is reported only on success. A failed upload leaves the last reported
            // progress value as it was.
            if (m_bFailed)
            {
                NotifyUploadStatus(FirmwareUploadStatus.Failed);
            }
            else
            {
                NotifyUploadStatus(FirmwareUploadStatus.Updated);
                NotifyUploadProgress(100);
            }
        }

        /// <summary>
        /// Raises UploadStatus on the calling thread with the component, host, port and status.
        /// Nothing happens when no handler is attached.
        /// </summary>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            if (UploadStatus != null)
                UploadStatus(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
        }

        /// <summary>
        /// Same pattern as NotifyUploadStatus, for progress values on the 0–100 scale.
        /// </summary>
        private void NotifyUploadProgress(double progress)
        {
            if (UploadProgress != null)
                UploadProgress(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
        }

        /// <summary>
        /// Runs on the TFTP server's thread for every session. Only sessions for this uploader's
        /// file name are turned into progress, scaled into the 0–30 range.
        /// </summary>
        private void OnSessionProgress(object sender, TftpProgressEventArgs e)
        {
            if (e.FileName.Equals(m_imageFileName))
            {
                NotifyUploadProgress(ProgressCalculator.CalculateProgress(0.0, DATA_TRANSPORT_PROGRESS_PART,
                                                                          e.Progress, 100.0));
            }
        }

        /// <summary>
        /// Filters by file name because the TFTP server is shared. The state is stored before the
        /// event is set, so the waiting step reads the final value.
        /// </summary>
        private void OnSessionFinished(object sender, TftpFinishedEventArgs e)
        {
            if (e.FileName.Equals(m_imageFileName))
            {
                m_dataTransferFinishedState = e.State;

                // Set returns false only if signalling fails, for example on a closed handle. That
                // is logged and otherwise ignored.
                if (!m_dataTransferFinished.Set())
                {
                    OcfHostInterface.LogInfo("The data transfer finished event could not be signalled");
                }
            }
        }

        /// <summary>
        /// Raised by the upload manager's failsafe discovery. The host name must match exactly,
        /// case included, and only an added device sets the flag.
        /// </summary>
        private void OnFailsafeDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            if (e.Added && e.HostName == HostOrIpAddress)
            {
                m_bFailSafe = true;
            }
        }

        /// <summary>
        /// Keeps Port and m_registrationType in line with rediscovery while the upload runs. A
        /// match on host name or IP address, ignoring case, is enough. Later steps and reconnects
        /// use the updated values.
        /// </summary>
        private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
            if (!Disposed)
            {
                if (e.Added)
                {
                    if (e.HostName.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase) ||
                        e.HostIpAddress.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase))
                    {
                        var foundPort = e.Port;

                        // internal service registration type does not have TXT records with device capabilities, i.e. whether device is secure or not.
                        // We have to assume because we expect it.
                        if (0x24FE == foundPort && m_secure)
                        {
                            // The discovered port 0x24FE is replaced by 0x24FF when a secure
                            // connection is wanted.
                            foundPort = 0x24FF;
                        }

                        // Port changes only affect connections made later. An open session keeps
                        // its port.
                        if (foundPort != Port)
                        {
                            OcfHostInterface.LogInfo("Port changed for {0} ({1}) from {2} to {3}", e.HostIpAddress,
                                                     HostOrIpAddress, Port, foundPort);
                            Port = foundPort;
                        }

                        // A new registration type changes which protocol branch every later step
                        // takes.
                        if (m_registrationType != e.RegistrationType)
                        {
                            OcfHostInterface.LogInfo("Registration type changed from {0} to {1} for {2} ({3}) {4}:{5}",
                                                     m_registrationType, e.RegistrationType, e.HostIpAddress,
                                                     HostOrIpAddress, e.HostName, e.Port);
                            m_registrationType = e.RegistrationType;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs on the controller's thread. Disconnecting and marking the session Invalid is how
        /// the step methods learn the connection is gone; they then fail the step or reconnect.
        /// </summary>
        private void OnOcaConnectionLost(object sender, Oca.Ocf.ConnectionLostEventArgs e)
        {
            if (m_ocaSessionID == e.SessionID)
            {
                OcfHostInterface.LogInfo("OCA connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                         m_ocaSessionID);
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }
        }

        /// <summary>
        /// OCP counterpart. WaitForAllDataSent fails on the Invalid ID, and WaitForStateOperational
        /// treats it as a cue to reconnect.
        /// </summary>
        private void OnOcpConnectionLost(object sender, Ixdalin.CAP.OCP.ConnectionLostEventArgs e)
        {
            if (m_ocpSessionID == e.SessionID)
            {
                OcfHostInterface.LogInfo("OCP connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port,
                                         m_ocpSessionID);
                OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
                m_ocpSessionID = SessionID.INVALID;
            }
        }
        #endregion Private methods
    }
}
