/*
 * Uploads an RPM operating-system package to one device over an OCA connection, stepping through a
 * state machine that a caller drives by calling ExecuteUploadStep repeatedly until it returns
 * false. Each call runs the handler for the current UploadState, and that handler sets the next
 * state. The handlers check the inputs, connect, read the package name and version from the RPM
 * lead, and compare them with the version on the device. If an update is needed they open the
 * image update, send 1024-byte packets asynchronously, verify the CRC and close the update. Finish
 * always releases the proxies and the session and then raises the final status. Responses to the
 * asynchronous commands arrive through OnOcaResponseReceived and are matched by command handle in
 * a locked list.
 */
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using Ixdalin.Omneo.Helpers;
using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Managers;
using Oca.Ocf;
using Oca.Ocp1;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Ixdalin.Omneo.DataTypes;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.OperatingSystemComponent
{
    /// <summary>
    /// Uploader for the operating-system component. All progress is kept in fields between calls,
    /// so a single instance serves a single upload run: the wait timers and the failure flag are
    /// never reset once set.
    /// </summary>
    public class OperatingSystemComponentUploader : BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        private const string OBJECT_NAME = "OperatingSystemComponentUploader";

        /// <summary>
        /// Upper bound for one BeginAddImageData payload. The last packet carries whatever remains,
        /// so 2500 bytes go out as 1024, 1024 and 452.
        /// </summary>
        private const uint MAX_NUMBER_OF_BYTES_PER_PACKET = 1024;

        /// <summary>
        /// Share of the progress range that data transport fills. Finish reports 100 only on
        /// success.
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 80.0;

        /// <summary>
        /// Milliseconds WaitForStateUpdating keeps polling the device state after its first call
        /// before the upload fails.
        /// </summary>
        private const int WAIT_UPDATING_TIME_OUT = 30 * 1000;

        /// <summary>
        /// Milliseconds End waits for the response to BeginEndActiveImageUpdate. This is longer
        /// than the per-packet limit.
        /// </summary>
        private const int UPLOAD_END_TIME_OUT = 180 * 1000;

        /// <summary>
        /// Milliseconds allowed between sending one data packet and receiving its response.
        /// </summary>
        private const int ADD_DATA_TIME_OUT = 15 * 1000;

        /// <summary>
        /// Byte offsets of the RPM format major and minor version in the package lead.
        /// DeterminePackageType accepts only 3.0, 3.1 and 4.0.
        /// </summary>
        private const int RPM_MAJOR_VERSION_POSITION = 4;

        private const int RPM_MINOR_VERSION_POSITION = 5;

        /// <summary>
        /// Offset and byte length of the name field inside the lead. That field holds the package
        /// name and the version joined by '-', padded with null characters.
        /// </summary>
        private const int RPM_NAME_POSITION = 10;

        private const int RPM_NAME_LENGTH = 66;

        /// <summary>
        /// Data must be longer than this many bytes before DeterminePackageType reads any lead
        /// field, so the offsets above stay inside the array.
        /// </summary>
        private const int RPM_LEAD_LENGTH = 94;

        /// <summary>
        /// Matches a single first character that is not a tilde, an ASCII letter or a digit.
        /// CompareRpmVersionPart removes only that one character.
        /// </summary>
        private const string VALID_RPM_VERSION_START_CHARACTERS_REGEX = @"\A[^~A-Za-z0-9]";

        /// <summary>
        /// Compared byte for byte with the first four bytes of the uploaded data to recognise an
        /// RPM package.
        /// </summary>
        private readonly byte[] RPM_IDENTIFICATION = new byte[] { 0xED, 0xAB, 0xEE, 0xDB };

        private bool m_useIpV6;

        private string m_hostOrIpAddress;

        private int m_port;

        private IPAddress m_localIPAddress;

        private bool m_secure;

        /// <summary>
        /// Image bytes and the CRC given by SetData. The array is read while packets are sent and
        /// while the package name and version are parsed.
        /// </summary>
        private byte[] m_data;

        private uint m_crc;

        /// <summary>
        /// Current step. Its default value Idle is the starting state.
        /// </summary>
        private UploadState m_uploadState;

        private OcaSessionID m_ocaSessionID;

        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;

        private OmneoFirmwareManagerProxy m_omneoFirmwareManagerProxy;

        /// <summary>
        /// Handle of the pending asynchronous command. SendData uses it for the current packet and
        /// End uses it for the end-update command, and it is looked up in m_receivedResponses.
        /// </summary>
        private OcaUint32 m_ocaCommandHandle;

        /// <summary>
        /// DateTime.MinValue in these timers means the phase has not begun. SendData and End treat
        /// it as the signal to send their command.
        /// </summary>
        private DateTime m_startWaitUpdatingTime;

        private DateTime m_startAddImageDataCommandTime;

        /// <summary>
        /// Counter passed as the packet number. It is incremented before each send, so the first
        /// packet is 1.
        /// </summary>
        private uint m_packetNumber;

        /// <summary>
        /// Size of the packet in flight, and the total confirmed so far. m_bytesSent grows only
        /// after EndAddImageData returns OK.
        /// </summary>
        private uint m_bytesToSend;

        private int m_bytesSent;

        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Handles reported by the proxy's ResponseReceived event. The list is used as the lock
        /// object, because the handler may run on another thread than ExecuteUploadStep.
        /// </summary>
        private List<UInt32> m_receivedResponses = new List<uint>();

        private DateTime m_startEndUploadTime;

        /// <summary>
        /// Sticky failure flag. Any step that sets it leads to Finished, and Finish uses it to
        /// choose between UploadFailed and UploadCompleted.
        /// </summary>
        private bool m_bFailed = false;

        /// <summary>
        /// Sets the three timers to their "not started" value and marks the session invalid. Finish
        /// and CheckVersion test these values before they act.
        /// </summary>
        public OperatingSystemComponentUploader()
        {
            m_startWaitUpdatingTime = DateTime.MinValue;
            m_startAddImageDataCommandTime = DateTime.MinValue;
            m_startEndUploadTime = DateTime.MinValue;
            m_ocaSessionID = OcaSessionID.Invalid;
        }

        /* IFirmwareImageUploader */
        public event EventHandler<UploadEventArgs> UploadStatus;

        public event EventHandler<ProgressEventArgs> UploadProgress;

        /// <summary>
        /// Fixed to OperatingSystemComponent. It is cast to OmneoComponent for log text and to
        /// OcaComponent through ushort when the update is begun.
        /// </summary>
        public OcpComponent ComponentType
        {
            get
            {
                if (!Disposed)
                {
                    return OcpComponent.OperatingSystemComponent;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// This uploader sets no limit of its own on parallel uploads.
        /// </summary>
        public int MaximumConcurrentUploads
        {
            get
            {
                if (!Disposed)
                {
                    return int.MaxValue;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }
        /* IFirmwareImageUploader */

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
                    m_hostOrIpAddress = value;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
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
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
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

        public IPAddress LocalIPAddress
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
        /// Keeps a reference to the caller's array, not a copy, so changing the array before
        /// SendData completes changes the bytes sent.
        /// </summary>
        public void SetData(byte[] data, int crc)
        {
            if (!Disposed)
            {
                m_data = data;
                // In the default unchecked context the bit pattern is kept, so a negative crc such
                // as -1 becomes 0xFFFFFFFF for VerifyImage.
                m_crc = (UInt32)crc;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Runs exactly one state handler per call and returns true until the Finished state has
        /// been handled. A poll that is still waiting (device state, packet response, end response)
        /// leaves the state unchanged, so the next call polls again.
        /// </summary>
        public bool ExecuteUploadStep()
        {
            if (!Disposed)
            {
                // Execute only one upload step because the OCP exchange may take a longer time than one uploader period and therefore we would execute the uploader-dependent actions twice
                bool bMoreExecutionNeeded = true;
                switch (m_uploadState)
                {
                    // The first call only moves to CheckParameters, so no check happens before the
                    // second call.
                    case UploadState.Idle:
                        m_uploadState = UploadState.CheckParameters;
                        break;
                    case UploadState.CheckParameters:
                        CheckParameters();
                        break;
                    case UploadState.Connecting:
                        Connect();
                        break;
                    case UploadState.CheckingVersion:
                        CheckVersion();
                        break;
                    case UploadState.Starting:
                        Start();
                        break;
                    case UploadState.WaitingForStateUpdating:
                        WaitForStateUpdating();
                        break;
                    case UploadState.SendingData:
                        SendData();
                        break;
                    case UploadState.VerifyingData:
                        VerifyData();
                        break;
                    case UploadState.Ending:
                        End();
                        break;
                    // Finish raises the final status event. Returning false here is the only way
                    // this method reports completion.
                    case UploadState.Finished:
                        Finish();
                        bMoreExecutionNeeded = false;
                        break;
                }

                return bMoreExecutionNeeded;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Must be set before the CheckParameters step runs. Without it that step fails and the
        /// upload ends. Unlike the other members, this one has no disposed check.
        /// </summary>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }

        #region Private members

        /// <summary>
        /// States in the order a successful upload passes through them. Any failure jumps to Ending
        /// (during data transfer) or straight to Finished.
        /// </summary>
        private enum UploadState
        {
            Idle,
            CheckParameters,
            Connecting,
            CheckingVersion,
            Starting,
            WaitingForStateUpdating,
            SendingData,
            VerifyingData,
            Ending,
            Finished
        }

        /// <summary>
        /// Only Rpm packages can be uploaded. Unknown stops CheckVersion with a failure.
        /// </summary>
        private enum ComponentPackageType
        {
            Unknown,
            Rpm
        }

        /// <summary>
        /// Releases the two proxies if Finish has not already done so. Disconnecting the session is
        /// left to Finish. The base Dispose runs in finally, so it is reached even if disposing a
        /// proxy throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    if (disposing)
                    {
                        #region release managed resources
                        if (null != m_ocaDeviceManagerProxy)
                        {
                            m_ocaDeviceManagerProxy.Dispose();
                        }

                        if (null != m_omneoFirmwareManagerProxy)
                        {
                            m_omneoFirmwareManagerProxy.Dispose();
                        }
                        #endregion
                    }

                    #region release unmanaged resources
                    // The proxies are cleared even on the finalizer path, so a later Finish skips
                    // them.
                    m_ocaDeviceManagerProxy = null;
                    m_omneoFirmwareManagerProxy = null;
                    #endregion
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Fails early when there is nothing to send or no manager to query. Both problems are
        /// logged before the failure flag is set.
        /// </summary>
        private void CheckParameters()
        {
            bool bParameterCheckedOk = true;
            if (null == (m_data) || (0 == m_data.Length))
            {
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port, (OmneoComponent)ComponentType);
                bParameterCheckedOk = false;
            }

            if (null == m_firmwareUploadManager)
            {
                OcfHostInterface.LogWarning("No firmware upload manager available.");
                bParameterCheckedOk = false;
            }

            if (bParameterCheckedOk)
            {
                // Uploading is raised only after both checks pass. A failed check goes straight to
                // Finished, which then raises UploadFailed.
                NotifyUploadStatus(FirmwareUploadStatus.Uploading);
                m_uploadState = UploadState.Connecting;
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Opens a OneTcp OCA session to HostOrIpAddress:Port. The registration type, domain name,
        /// service browser and PSK identity are looked up through the firmware upload manager.
        /// </summary>
        private void Connect()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            // Each handler repeats this check of the registration type, accepting REG_TYPE_OCA or
            // REG_TYPE_OCA_SEC regardless of case. Any other value ends the upload as failed.
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcfHostInterface.LogInfo("Trying to make a{2} connection to {0}:{1}", HostOrIpAddress, Port, (Secure ? " secure" : "n insecure"));

                // Build connection info
                OcaConnectParameters connectInfo = new Ocp1ConnectParameters(
                    new OcaString(HostOrIpAddress),
                    (OcaUint16)Port,
                    SocketNetworkProtocolType.OneTcp,
                    m_firmwareUploadManager.GetServiceBrowser(registrationType, m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress)) as Ocp1ServiceBrowser,
                    new OcaString(HostOrIpAddress),
                    Secure,
                    new OcaString(m_firmwareUploadManager.PskIdentity));

                // Connect to device
                m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, connectInfo);
                // Connect signals failure with OcaSessionID.Invalid rather than an exception.
                // Finish only disconnects sessions that are not Invalid.
                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                    OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                    m_uploadState = UploadState.CheckingVersion;
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                }
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Decides whether an upload is needed by comparing the package version in the data with
        /// the version installed on the device. An upload that is not needed finishes without the
        /// failure flag set, so it is reported as UploadCompleted.
        /// </summary>
        private void CheckVersion()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcaSessionID sessionId = m_ocaSessionID;
                if (OcaSessionID.Invalid != sessionId)
                {
                    // The package type comes from the data's lead bytes. The name and version are
                    // read only for a recognised type.
                    ComponentPackageType packageType = DeterminePackageType();
                    if (ComponentPackageType.Unknown != packageType)
                    {
                        string packageName = GetPackageName(packageType);
                        string version = GetPackageVersion(packageType);

                        // This proxy is created here and reused by Start, SendData, VerifyData and
                        // End. Finish and Dispose release it.
                        m_omneoFirmwareManagerProxy = new OmneoFirmwareManagerProxy(sessionId);

                        OcfHostInterface.LogInfo("Retrieving installed {0} package version on {1}:{2}", packageType, HostOrIpAddress, Port);
                        OcaString installedVersion;
                        // Asks the device for the installed version of this package by name. Any
                        // status other than OK fails the upload.
                        OcaStatus status = m_omneoFirmwareManagerProxy.GetOperatingSystemComponentVersion(new OcaString(packageName), out installedVersion);
                        if (OcaStatus.OK == status)
                        {
                            // An update happens only when the new version is strictly greater. An
                            // equal or older package goes to Finished.
                            if (UpdateRequired(packageType, packageName, installedVersion.Value, version))
                            {
                                m_uploadState = UploadState.Starting;
                            }
                            else
                            {
                                // Finishing without failure makes Finish report UploadCompleted
                                // with progress 100 even though no data was sent.
                                m_uploadState = UploadState.Finished;
                            }
                        }
                        else
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;
                            OcfHostInterface.LogError("Retrieving installed {0} package version on {1}:{2} failed (rc = {3})", packageType, HostOrIpAddress, Port, status);
                        }
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Unknown package type to update operating system component on {0}:{1}", HostOrIpAddress, Port);
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("No connection available to update operating system component on {0}:{1}", HostOrIpAddress, Port);
                }
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Opens the device's active image update for this component. It also creates the device
        /// manager proxy that WaitForStateUpdating polls.
        /// </summary>
        private void Start()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcaSessionID sessionId = m_ocaSessionID;
                if (OcaSessionID.Invalid != sessionId)
                {
                    // Get device manager
                    m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(sessionId);
                    OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);

                    // m_omneoFirmwareManagerProxy was created in CheckVersion, which is the only
                    // path into this state.
                    OcaStatus status = m_omneoFirmwareManagerProxy.BeginActiveImageUpdate((OcaComponent)(ushort)ComponentType);
                    if (OcaStatus.OK == status)
                    {
                        m_uploadState = UploadState.WaitingForStateUpdating;
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Starting upload {0} on {1}:{2} failed (rc = {3})", (OmneoComponent)ComponentType, HostOrIpAddress, Port, status);
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Starting upload {0} on {1}:{2} failed (No connection available)", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                }
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Polls the device state once per step until the device reports it is updating. It fails
        /// after WAIT_UPDATING_TIME_OUT or as soon as the session is no longer valid.
        /// </summary>
        private void WaitForStateUpdating()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // The start time is stamped only on the first poll and never reset, so the 30
                // second window covers all polls of this instance.
                if (DateTime.MinValue == m_startWaitUpdatingTime)
                {
                    m_startWaitUpdatingTime = System.DateTime.Now;
                }

                DateTime now = System.DateTime.Now;
                // A session that is no longer valid is treated like a timeout.
                if (true == OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                {
                    if ((now - m_startWaitUpdatingTime).TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
                    {
                        OcaDeviceState deviceState;
                        // A failed GetState call does not fail the upload. The state stays the
                        // same and the next step polls again until the timeout.
                        if (OcaStatus.OK == m_ocaDeviceManagerProxy.GetState(out deviceState))
                        {
                            // Continues only when bit 16 (marked Updating) is set and bit 4 is
                            // clear. Any other combination keeps waiting.
                            if ((16 /* Updating */ == ((int) deviceState & 16 /* Updating */)) && (4 != ((int) deviceState & 4)))
                            {
                                OcfHostInterface.LogInfo("Device state on {0}:{1} now {2}", HostOrIpAddress, Port, deviceState);

                                m_uploadState = UploadState.SendingData;
                            }
                        }
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                    }
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;
                    OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                }
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Sends the image one packet at a time. The first call for a packet sends it
        /// asynchronously; this call and later calls then look for its response until it arrives or
        /// ADD_DATA_TIME_OUT passes. Failures here go to Ending so the device still receives the
        /// end-update command.
        /// </summary>
        private void SendData()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // Initial sending of next packet
                if (DateTime.MinValue == m_startAddImageDataCommandTime)
                {
                    // The handler is attached per packet and detached once that packet completes
                    // or fails, so responses are collected only while a packet is in flight.
                    m_omneoFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;
                    m_startAddImageDataCommandTime = DateTime.Now;
                    // Packet size is the rest of the data, capped at 1024. With 2500 bytes and
                    // 2048 confirmed, 452 remain and are sent as the last packet.
                    m_bytesToSend = (UInt32)(m_data.Length - m_bytesSent);
                    if (MAX_NUMBER_OF_BYTES_PER_PACKET < m_bytesToSend)
                    {
                        m_bytesToSend = MAX_NUMBER_OF_BYTES_PER_PACKET;
                    }

                    byte[] packetData = new byte[m_bytesToSend];
                    Array.Copy(m_data, m_bytesSent, packetData, 0, m_bytesToSend);

                    // Send next packet
                    m_packetNumber++;
                    // BeginAddImageData returning false means the command was not sent. The timer
                    // is reset and the failure flag is set, so the response handling below is
                    // skipped.
                    if (false == m_omneoFirmwareManagerProxy.BeginAddImageData(m_packetNumber, new OcaBlob(packetData), out m_ocaCommandHandle, IntPtr.Zero))
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Ending;
                        OcfHostInterface.LogError("Could not asynchronously send out packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                        m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                        m_startAddImageDataCommandTime = DateTime.MinValue;
                    }
                }
                // Response handling
                if (!m_bFailed)
                {
                    // Response handling runs in the same call as the send, so a fast response can
                    // complete the packet in a single step.
                    DateTime now = System.DateTime.Now;
                    if (true == OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                    {
                        if ((now - m_startAddImageDataCommandTime).TotalMilliseconds <= ADD_DATA_TIME_OUT)
                        {
                            // The lock is taken on the list because OnOcaResponseReceived adds to
                            // it under the same lock. Each path below releases it before calling
                            // into the proxy.
                            Monitor.Enter(m_receivedResponses);
                            if (m_receivedResponses.Contains((uint)m_ocaCommandHandle))
                            {
                                // The list is cleared on a match, so handles from earlier commands
                                // do not build up or get matched by a later packet.
                                m_receivedResponses.Clear();
                                Monitor.Exit(m_receivedResponses);
                                // Collects the result of the asynchronous command. Only an OK
                                // result counts the packet as sent.
                                OcaStatus status = m_omneoFirmwareManagerProxy.EndAddImageData(m_ocaCommandHandle);
                                if (OcaStatus.OK == status)
                                {
                                    // The progress call passes 0 and DATA_TRANSPORT_PROGRESS_PART
                                    // as the range, together with the confirmed and total byte
                                    // counts.
                                    m_bytesSent += (int) m_bytesToSend;
                                    NotifyUploadProgress(ProgressCalculator.CalculateProgress(0, DATA_TRANSPORT_PROGRESS_PART, m_bytesSent, m_data.Length));
                                    // Exact equality ends the transfer, because each packet size
                                    // is capped at the bytes that remain.
                                    if (m_bytesSent == m_data.Length)
                                    {
                                        m_uploadState = UploadState.VerifyingData;
                                    }
                                }
                                else
                                {
                                    m_bFailed = true;
                                    m_uploadState = UploadState.Ending;
                                    OcfHostInterface.LogError("Could not send packet {0} for {1} to {2}:{3}. Result = {4}", m_packetNumber, (OmneoComponent)ComponentType, HostOrIpAddress, Port, status);
                                }

                                // Resetting the timer to MinValue makes the next step send the
                                // next packet. After the last packet the state has already moved
                                // to VerifyingData.
                                m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                                m_startAddImageDataCommandTime = DateTime.MinValue;
                            }
                            else
                            {
                                Monitor.Exit(m_receivedResponses);
                            }
                        }
                        else
                        {
                            // No response within 15 seconds of the send fails the upload and moves
                            // to Ending.
                            m_bFailed = true;
                            m_uploadState = UploadState.Ending;
                            OcfHostInterface.LogError("Time out sending packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                            m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                            m_startAddImageDataCommandTime = DateTime.MinValue;
                        }
                    }
                    else
                    {
                        m_bFailed = true;
                        m_uploadState = UploadState.Ending;
                        OcfHostInterface.LogError("Time out sending packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                        m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                        m_startAddImageDataCommandTime = DateTime.MinValue;
                    }
                }
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Asks the device to check the received image against the CRC from SetData. A failure is
        /// recorded but still goes to Ending, so the image update is closed in either case.
        /// </summary>
        private void VerifyData()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                OcfHostInterface.LogInfo("Verifying {0} image on {1}:{2}", (OmneoComponent)ComponentType, HostOrIpAddress, Port);

                // m_crc was converted from the int passed to SetData.
                OmneoCrc imageCrc = new OmneoCrc(m_crc);
                OcaStatus status = m_omneoFirmwareManagerProxy.VerifyImage(imageCrc);
                if (OcaStatus.OK != status)
                {
                    m_bFailed = true;
                    OcfHostInterface.LogError("Verification of {0} on {1}:{2} failed. Result = {3}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, status);
                }
                m_uploadState = UploadState.Ending;
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Sends the end-update command once, then polls for its response for up to
        /// UPLOAD_END_TIME_OUT. If the upload has already failed, the command is still sent, the
        /// wait is skipped and the state moves straight to Finished.
        /// </summary>
        private void End()
        {
            string registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);

            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase) || FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
            {
                if (null != m_omneoFirmwareManagerProxy)
                {
                    // The MinValue check makes the command go out only on the first call in this
                    // state. The handler attached here is detached in Finish, not in End.
                    if (DateTime.MinValue == m_startEndUploadTime)
                    {
                        m_omneoFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;
                        m_startEndUploadTime = System.DateTime.Now;
                        OcfHostInterface.LogInfo("Ending upload on {0}:{1}", HostOrIpAddress, Port);

                        // m_ocaCommandHandle now holds the end-update handle, replacing the last
                        // packet's handle.
                        if (false == m_omneoFirmwareManagerProxy.BeginEndActiveImageUpdate(out m_ocaCommandHandle, IntPtr.Zero))
                        {
                            m_bFailed = true;
                            OcfHostInterface.LogError("Command for ending upload of {0} to {1}:{2} failed.", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                        }
                    }
                }

                bool bResponseReceived = false;

                // Waiting is skipped once any earlier step has failed.
                if (!m_bFailed)
                {
                    if ((System.DateTime.Now - m_startEndUploadTime).TotalMilliseconds <= UPLOAD_END_TIME_OUT)
                    {
                        Monitor.Enter(m_receivedResponses);
                        // A matching handle means the end-update response has arrived.
                        // EndEndActiveImageUpdate then reports whether the device accepted the
                        // image.
                        if (m_receivedResponses.Contains((uint)m_ocaCommandHandle))
                        {
                            m_receivedResponses.Clear();
                            Monitor.Exit(m_receivedResponses);
                            bResponseReceived = true;

                            OcaStatus status = m_omneoFirmwareManagerProxy.EndEndActiveImageUpdate(m_ocaCommandHandle);
                            if (OcaStatus.OK != status)
                            {
                                m_bFailed = true;
                                OcfHostInterface.LogError("Ending upload of {0} to {1}:{2} failed. Result = {3}", (OmneoComponent)ComponentType, HostOrIpAddress, Port, status);
                            }
                        }
                        else
                        {
                            Monitor.Exit(m_receivedResponses);
                            // With no response yet and the session still valid, the state stays
                            // Ending and the next step polls again. A session closed by the device
                            // counts as failure.
                            if (!OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                            {
                                m_bFailed = true;
                                OcfHostInterface.LogError("Ending upload of {0} to {1}:{2} failed. Connection was closed by the device.", (OmneoComponent)ComponentType, HostOrIpAddress, Port);
                            }
                        }
                    }
                    else
                    {
                        m_bFailed = true;
                        OcfHostInterface.LogError("Did not receive response for upload end of {0} on {1}:{2} after {3} seconds.", (OmneoComponent)ComponentType, HostOrIpAddress, Port, UPLOAD_END_TIME_OUT / 1000);
                    }
                }

                // Finish releases the handler, both proxies and the session.
                if (m_bFailed || bResponseReceived)
                {
                    // A poll that is still waiting without failure leaves the state at Ending.
                    m_uploadState = UploadState.Finished;
                }
            }
            else
            {
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);

                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Runs on every path that ends the state machine. It detaches the response handler,
        /// disposes both proxies, disconnects the session and then raises the final status.
        /// </summary>
        private void Finish()
        {
            // Each resource is released only if it exists, so Finish works after failures at any
            // earlier step, including before the proxies were created.
            if (null != m_omneoFirmwareManagerProxy)
            {
                m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                m_omneoFirmwareManagerProxy.Dispose();
                m_omneoFirmwareManagerProxy = null;
            }

            if (null != m_ocaDeviceManagerProxy)
            {
                m_ocaDeviceManagerProxy.Dispose();
                m_ocaDeviceManagerProxy = null;
            }

            // The session is marked Invalid after disconnecting, so a second release attempt is
            // skipped.
            if (OcaSessionID.Invalid != m_ocaSessionID)
            {
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
                OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
                m_ocaSessionID = OcaSessionID.Invalid;
            }

            // Progress 100 is reported only on success. A failed upload keeps the last transport
            // progress.
            if (m_bFailed)
            {
                NotifyUploadStatus(FirmwareUploadStatus.UploadFailed);
            }
            else
            {
                NotifyUploadStatus(FirmwareUploadStatus.UploadCompleted);
                NotifyUploadProgress(100.0);
            }
        }

        /// <summary>
        /// Recognises an RPM package by its first four bytes and the format version in the lead.
        /// Any data of 94 bytes or fewer is Unknown without being read.
        /// </summary>
        private ComponentPackageType DeterminePackageType()
        {
            ComponentPackageType packageType = ComponentPackageType.Unknown;
            if (m_data.Length > RPM_LEAD_LENGTH)
            {
                byte[] identification = new byte[RPM_IDENTIFICATION.Length];
                // Copies the first four bytes for a structural comparison with RPM_IDENTIFICATION.
                Array.Copy(m_data, identification, RPM_IDENTIFICATION.Length);
                if (((IStructuralEquatable)identification).Equals(RPM_IDENTIFICATION, StructuralComparisons.StructuralEqualityComparer))
                {
                    // Accepted format versions are 3.0, 3.1 and 4.0. Other versions are logged and
                    // the type stays Unknown.
                    if (((0x3 == m_data[RPM_MAJOR_VERSION_POSITION]) && ((0x0 == m_data[RPM_MINOR_VERSION_POSITION]) || (0x1 == m_data[RPM_MINOR_VERSION_POSITION]))) || ((0x4 == m_data[RPM_MAJOR_VERSION_POSITION]) && (0x0 == m_data[RPM_MINOR_VERSION_POSITION])))
                    {
                        packageType = ComponentPackageType.Rpm;
                    }
                    else
                    {
                        OcfHostInterface.LogError("Unsupported version {0}.{1} of Rpm package for {2}:{3}", m_data[RPM_MAJOR_VERSION_POSITION], m_data[RPM_MINOR_VERSION_POSITION], HostOrIpAddress, Port);
                    }
                }
            }

            OcfHostInterface.LogInfo("Package type of upload data for {0}:{1} is {2}", HostOrIpAddress, Port, packageType);
            return packageType;
        }

        /// <summary>
        /// Extracts the package name from the lead's name field by taking '-'-separated segments
        /// until the remainder starts with a digit. For example, "tool-a-1.2.3-4" followed by null
        /// padding gives "tool-a".
        /// </summary>
        private string GetPackageName(ComponentPackageType packageType)
        {
            string packageName = null;

            if (packageType == ComponentPackageType.Rpm)
            {
                // The field is 66 bytes decoded as UTF-8, so the string keeps its null padding.
                string combinedPackageNameAndVersion = ReadRpmPackageNameAndVersionFromData(m_data);

                StringBuilder nameBuilder = new StringBuilder();

                /* The below method for parsing package name and version combination will work when both the package name and version combination 
                 * given as packageName#version before passing the data to uploader.
                 * Or
                 * when the package name and version is using '-' separator in the package xml.
                 * Otherwise this whole concept simply fails as we can't determine where the package name ends and the version part begins.
                 * For example, if the package name and version combination is ownOS#1-1.11.0, how do we know that the package name is 
                 * ownOS#1 or ownOS#1-1 or ownOS#1-1.11.0.In order to find out, we need to understand the version format,
                 * a version format for OcaDevice is 2.3.x version string. I hope we will not need to introduce any restriction in 
                 * the package name and keep things simple here to parse loosely.*/

                // Check if the remaining part starts with a non-digit. Hard to guess if it's actually a version part.
                var regex = new Regex(@"^\D.*", RegexOptions.Compiled);

                // Check if version part starts with a digit. In that case version part starts with '-' separator.
                // If package name part starts with a digit then there could be multiple '-' separators and version part in that case is the last part after the last '-'.
                while (regex.IsMatch(combinedPackageNameAndVersion))
                {
                    // Segments after the first are joined back with the '-' that separated them.
                    if (0 < nameBuilder.Length)
                    {
                        nameBuilder.Append('-');
                    }
                    // The segment ends at the next '-'. The segment and that '-' are then removed
                    // from the remainder, for example "tool-a-1.2.3-4" becomes "a-1.2.3-4".
                    string namePart = combinedPackageNameAndVersion.Substring(0, combinedPackageNameAndVersion.IndexOf('-'));
                    nameBuilder.Append(namePart);
                    combinedPackageNameAndVersion = combinedPackageNameAndVersion.Remove(0, namePart.Length+1);
                }
                
                packageName = combinedPackageNameAndVersion.Substring(0, Math.Max(0, combinedPackageNameAndVersion.IndexOf('-')));
                // The name returned is the segments collected in nameBuilder.
                packageName = nameBuilder.ToString();
            }
            else
            {
                OcfHostInterface.LogWarning("Trying to retrieve package name of unknown type of upload data for {0}:{1}", HostOrIpAddress, Port);
            }

            OcfHostInterface.LogInfo("Package name of upload data for {0}:{1} is '{2}'", HostOrIpAddress, Port, packageName);
            return (packageName);
        }

        /// <summary>
        /// The version is whatever follows the package name and its '-' separator in the name
        /// field.
        /// </summary>
        private string GetPackageVersion(ComponentPackageType packageType)
        {
            string packageVersion = null;

            if (packageType == ComponentPackageType.Rpm)
            {
                // GetPackageName is called again here, so it parses and logs a second time. For
                // "tool-a-1.2.3-4" the name length 6 plus the separator removes 7 characters,
                // leaving "1.2.3-4" and padding.
                packageVersion = ReadRpmPackageNameAndVersionFromData(m_data).Remove(0, GetPackageName(packageType).Length+1);
                // The name field has a constant length and is padded with null characters,
                // hence these need to be removed else version comparision will fail
                packageVersion = packageVersion.Replace("\0", "");

            }
            else
            {
                OcfHostInterface.LogWarning("Trying to retrieve package version of unknown type of upload data for {0}:{1}", HostOrIpAddress, Port);
            }

            OcfHostInterface.LogInfo("Package version of upload data for {0}:{1} is '{2}'", HostOrIpAddress, Port, packageVersion);
            return (packageVersion);
        }

        /// <summary>
        /// Returns true only when the new version is strictly greater than the installed one.
        /// Epoch, then version, then release are compared, and the first part that differs decides.
        /// </summary>
        private bool UpdateRequired(ComponentPackageType packageType, string packageName, string installedVersion, string newVersion)
        {
            bool bUpdateRequired = false;

            OcfHostInterface.LogInfo("Checking if update is required for package {0} (type {1}) on {2}:{3}. Installed version = {4}, new version = {5}", packageName, packageType, HostOrIpAddress, Port, installedVersion, newVersion);
            if (packageType == ComponentPackageType.Rpm)
            {
                // Strings that are equal ignoring case skip parsing and never cause an update.
                if (!installedVersion.Equals(newVersion, StringComparison.OrdinalIgnoreCase))
                {
                    // First, split installed and new version both in epoch, version and release

                    string installedEpoch;
                    string installedVersionPart;
                    string installedRelease;
                    // A string without '-' leaves version and release null. If both strings lack
                    // '-', only the epochs can differ, and equal epochs compare as 0, so no update
                    // happens.
                    ParseRpmVersionString(installedVersion, out installedEpoch, out installedVersionPart, out installedRelease);

                    string newEpoch;
                    string newVersionPart;
                    string newRelease;
                    ParseRpmVersionString(newVersion, out newEpoch, out newVersionPart, out newRelease);

                    // Second, compare parts
                    int versionComparision = CompareRpmVersionPart(packageName, installedEpoch, newEpoch);
                    // A positive value means the new part is greater. CompareRpmVersionPart can
                    // return any sign-carrying value from CompareOrdinal, so only the sign is
                    // tested.
                    if (0 == versionComparision)
                    {
                        versionComparision = CompareRpmVersionPart(packageName, installedVersionPart, newVersionPart);
                        if (0 == versionComparision)
                        {
                            versionComparision = CompareRpmVersionPart(packageName, installedRelease, newRelease);
                            if (0 < versionComparision)
                            {
                                bUpdateRequired = true;
                            }
                        }
                        else if (0 < versionComparision)
                        {
                            bUpdateRequired = true;
                        }
                    }
                    else if (0 < versionComparision)
                    {
                        bUpdateRequired = true;
                    }
                }
            }
            else
            {
                OcfHostInterface.LogWarning("Trying to check if an update is required for unknown package type of upload data for package {0} on {1}:{2}", packageName, HostOrIpAddress, Port);
            }

            OcfHostInterface.LogInfo("Update of package {0} on {1}:{2} is {3}required", packageName, HostOrIpAddress, Port, (bUpdateRequired ? "" : "not "));
            return (bUpdateRequired);
        }

        /// <summary>
        /// Returns the lead's name field. The caller must have checked that the data is longer than
        /// RPM_LEAD_LENGTH.
        /// </summary>
        private static string ReadRpmPackageNameAndVersionFromData(byte[] data)
        {
            return (Encoding.UTF8.GetString(data, RPM_NAME_POSITION, RPM_NAME_LENGTH));
        }

        /// <summary>
        /// Splits "epoch:version-release". The epoch defaults to "0" when there is no ':'.
        /// </summary>
        private static void ParseRpmVersionString(string versionString, out string epoch, out string version, out string release)
        {
            epoch = "0";
            version = null;
            release = null;

            // With no ':', separatorPos stays -1, so separatorPos + 1 below is index 0 and the
            // version starts at the beginning.
            int separatorPos = versionString.IndexOf(':');
            int versionSeparatorPos = -1;
            if (separatorPos >= 0)
            {
                epoch = versionString.Substring(0, separatorPos);
                // Searches for '-' only from the colon onward, so the epoch text cannot supply the
                // separator.
                versionSeparatorPos = versionString.IndexOf('-', separatorPos);
            }
            else
            {
                versionSeparatorPos = versionString.IndexOf('-');
            }

            if (versionSeparatorPos >= 0)
            {
                // For "2:1.4.0-7": separatorPos 1 and '-' at 7 give version "1.4.0" and release
                // "7". For "1.4.0-7" the same formula gives "1.4.0" because separatorPos is -1.
                version = versionString.Substring(separatorPos + 1, versionSeparatorPos - separatorPos - 1);
                release = versionString.Substring(versionSeparatorPos + 1);
            }

            OcfHostInterface.LogInfo("Version string {0} parsed into epoch {1}, version {2} and release {3}", versionString, epoch, version, release);
        }

        /// logic is based on https://en.wikipedia.org/wiki/RPM_Package_Manager#Package_versioning
        /// and http://rpm5.org/files/popt/rpm.html
        private static int CompareRpmVersionPart(string packageName, string installedVersionPart, string newVersionPart)
        {
            // Compares one RPM version part, returning positive when the new part is greater,
            // negative when the installed part is greater, and 0 when they are equal.
            // Dot-separated sections are compared from left to right.
            int comparision = 0;

            // A blank package name raises ArgumentNullException before anything is compared.
            if (string.IsNullOrWhiteSpace(packageName))
            {
                throw new ArgumentNullException(packageName);
            }

            // When the installed version-release is empty while the new version-release exists, always install
            if (string.IsNullOrWhiteSpace(installedVersionPart) && !string.IsNullOrWhiteSpace(newVersionPart))
            {
                // Two empty or whitespace parts fall through every branch and compare as 0.
                comparision = 1;
            }
            // When the installed version-release exists while the new version-release is empty, always do not install
            else if (!string.IsNullOrWhiteSpace(installedVersionPart) && string.IsNullOrWhiteSpace(newVersionPart))
            {
                comparision = -1;
            }
            else if (!string.IsNullOrWhiteSpace(installedVersionPart) && !string.IsNullOrWhiteSpace(newVersionPart))
            {
                if (!installedVersionPart.Equals(newVersionPart, StringComparison.Ordinal))
                {
                    // if installed or new version-release have invalid start character(symbols and special symbols ~^) then it won’t be compared for that character.
                    installedVersionPart = Regex.Replace(installedVersionPart, VALID_RPM_VERSION_START_CHARACTERS_REGEX, string.Empty, RegexOptions.Compiled);
                    // Only one leading character is removed from each side, so "..1" keeps its
                    // second dot.
                    newVersionPart = Regex.Replace(newVersionPart, VALID_RPM_VERSION_START_CHARACTERS_REGEX, string.Empty, RegexOptions.Compiled);

                    // The presence of a tilde (~) symbol is the last thing that will be considered.
                    // Versions of deployment are always preferred over the released or generic version.
                    // When installed version-release is deployment and new version-release is not deployment then do not install the new version-release.
                    if (installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase) && !newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                    {
                        comparision = -1;
                    }
                    // When new version-release is deployment and installed version-release is not deployment then install the new version-release.
                    else if (!installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase) && newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                    {
                        comparision = 1;
                    }
                    // When both installed and new version-release are deployment then compare-ignore tilde(~) symbol and compare rest of the version-release.
                    else if (installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase) && newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                    {
                        installedVersionPart = installedVersionPart.TrimStart(new[] { '~' });
                        newVersionPart = newVersionPart.TrimStart(new[] { '~' });
                    }

                    // Section comparison runs only when neither side starts with '~'. When just
                    // one side had a tilde, the ±1 above is kept.
                    if (!installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase) && !newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                    {
                        // Example: installed "1.10" and new "1.9". The first sections are equal.
                        // In the second, "10" is longer than "9", so the result is -1 and no
                        // update happens.
                        var installedVersionSections = installedVersionPart.Split('.').ToList();
                        var newVersionSections = newVersionPart.Split('.').ToList();

                        while (installedVersionSections.Count > 0 && newVersionSections.Count > 0 && comparision == 0)
                        {
                            //then compare each part to determine where the version is larger.
                            string installedSection = installedVersionSections[0];
                            string newSection = newVersionSections[0];
                            bool isNumeric = false;

                            // A section counts as numeric when the installed section starts with a
                            // digit. Numeric sections rank above alphabetic ones.
                            if (char.IsDigit(installedSection[0]) == true)
                            {
                                isNumeric = true;
                                // An installed numeric section against a new section that starts
                                // with a letter gives -1, because the installed side ranks higher.
                                string validNumericSection = string.Concat(newSection.TakeWhile((c) => char.IsDigit(c)));
                                //valid numeric section w.r.t new package is empty then new package will be less than installed version.
                                if (validNumericSection.Length == 0)
                                {
                                    comparision = -1;
                                    break;
                                }
                            }
                            else
                            {
                                isNumeric = false;
                                // The reverse case: an installed section that starts with a
                                // non-digit against a new one that starts with a digit gives 1.
                                string invalidNumericSection = string.Concat(newSection.TakeWhile((c) => !char.IsDigit(c)));
                                //not valid numeric section w.r.t new package is empty then new package will be greater than installed version.
                                if (invalidNumericSection.Length == 0)
                                {
                                    comparision = 1;
                                    break;
                                }
                            }

                            if (comparision == 0)
                            {
                                //Sequential zeros that do not include a decimal point are collected
                                if (isNumeric == true)
                                {
                                    //Leading zeros are ignored
                                    while (installedSection.Length > 1 && installedSection[0] == '0')
                                    {
                                        // Zeros are removed only while a digit follows, so "0" and
                                        // "0a" keep their zero and "007" becomes "7".
                                        if (char.IsDigit(installedSection[1]))
                                        {
                                            installedSection = installedSection.Remove(0, 1);
                                            continue;
                                        }
                                        else
                                        {
                                            break;
                                        }
                                    }

                                    // Same zero stripping for the new section, written as a single
                                    // loop condition.
                                    while (newSection.Length > 1 && newSection[0] == '0' && char.IsDigit(newSection[1]))
                                    {
                                        newSection = newSection.Remove(0, 1);
                                    }

                                    //If one grouping of sequential digits is longer than another, the longer grouping is the larger number
                                    if (installedSection.Length > newSection.Length)
                                    {
                                        // Length is measured over the whole section after zero
                                        // stripping. For example, installed "10" against new "9"
                                        // gives -1.
                                        comparision = -1;
                                    }
                                    else if (installedSection.Length < newSection.Length)
                                    {
                                        comparision = 1;
                                    }
                                }

                                //If both groupings are the same length, then the rpm header will do a string comparison with the output of strcmp().
                                if (comparision == 0)
                                {
                                    // Equal-length numeric sections and all alphabetic sections
                                    // are compared character by character, with new first. So new
                                    // "13" against installed "12" is positive, and new "beta"
                                    // against installed "alpha" is positive.
                                    comparision = string.CompareOrdinal(newSection, installedSection);
                                }
                            }

                            // The leading sections are consumed only when the loop continues. The
                            // breaks above leave both lists as they are, and the nonzero result
                            // then skips the check for leftover sections.
                            installedVersionSections.RemoveAt(0);
                            newVersionSections.RemoveAt(0);
                        }


                        // When all shared sections are equal, extra sections on the installed side
                        // give -1 and extra sections on the new side give 1. When both lists run
                        // out at the same time the result stays 0.
                        if (comparision == 0)
                        {
                            // Example: installed "1.2" against new "1.2.1" leaves one new section,
                            // so the result is 1.
                            if (installedVersionSections.Count > 0)
                            {
                                comparision = -1;
                            }
                            else if (newVersionSections.Count > 0)
                            {
                                comparision = 1;
                            }
                        }
                    }
                }
            }

            return comparision;
        }

        /// <summary>
        /// Raises the event on the thread that called ExecuteUploadStep. Nothing happens when there
        /// are no subscribers.
        /// </summary>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            if (null != UploadStatus)
            {
                UploadStatus.Invoke(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));
            }
        }

        /// <summary>
        /// Progress is raised the same way as status, tagged with the component, host and port.
        /// </summary>
        private void NotifyUploadProgress(double progress)
        {
            if (null != UploadProgress)
            {
                UploadProgress.Invoke(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));
            }
        }

        /// <summary>
        /// Records every response handle that the proxy reports. SendData and End look up their own
        /// handle in this list and clear it on a match.
        /// </summary>
        private void OnOcaResponseReceived(object sender, ResponseReceivedEventArgs e)
        {
            lock (m_receivedResponses)
            {
                m_receivedResponses.Add((uint)e.Handle);
            }
        }
        #endregion
    }
}
