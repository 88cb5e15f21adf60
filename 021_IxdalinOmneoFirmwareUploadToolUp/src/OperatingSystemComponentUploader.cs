using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;

using Oca.HostInterface.Interfaces;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies;
using Oca.Occ.Proxies.Managers;
using Oca.Ocf;
using Oca.Ocp1;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.OperatingSystemComponent
{
    /// <summary>
    /// This class uploads a package to one operating system component of one audio device.
    /// </summary>
    public class OperatingSystemComponentUploader : BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        #region Private properties

        /// <summary>
        /// Name of this class used by exceptions.
        /// </summary>
        private const string OBJECT_NAME = "OperatingSystemComponentUploader";

        /// <summary>
        /// Maximum number of bytes per encrypted packet sent over the firmware update channel.
        /// </summary>
        private const uint MAX_NUMBER_OF_BYTES_PER_PACKET = 1024;

        /// <summary>
        /// The data transport progress part is 80%.
        /// </summary>
        private const double DATA_TRANSPORT_PROGRESS_PART = 80.0;

        /// <summary>
        /// Timeout in milliseconds for waiting for the updating state of the device.
        /// </summary>
        private const int WAIT_UPDATING_TIME_OUT = 30000;

        /// <summary>
        /// Timeout in milliseconds for waiting for the end of the upload.
        /// </summary>
        private const int UPLOAD_END_TIME_OUT = 180000;

        /// <summary>
        /// Timeout in milliseconds for waiting for the response to adding image data.
        /// </summary>
        private const int ADD_DATA_TIME_OUT = 15000;

        /// <summary>
        /// Position of Rpm major verison in Rpm lead, counted from 0
        /// </summary>
        private const int RPM_MAJOR_VERSION_POSITION = 4;

        /// <summary>
        /// Position of Rpm minor verison in Rpm lead, counted from 0
        /// </summary>
        private const int RPM_MINOR_VERSION_POSITION = 5;

        /// <summary>
        /// Position of Rpm name in Rpm lead, counted from 0
        /// </summary>
        private const int RPM_NAME_POSITION = 10;

        /// <summary>
        /// Length of Rpm name in Rpm lead
        /// </summary>
        private const int RPM_NAME_LENGTH = 66;

        /// <summary>
        /// Length of complete Rpm lead
        /// </summary>
        private const int RPM_LEAD_LENGTH = 94;

        /// <summary>
        /// String defining the valid Rpm version start characters regular expression.
        /// Defines the following character sets, without braces ranges:
        /// - (whole string start '\A')
        /// - not (negated set '[^'), at the beginning
        /// - set, not containing tilde to include '~' only where required by Rpm version comparison rules
        /// - 0-9
        /// - A-Z
        /// - a-z
        /// - (end of negated set ']'), at the end
        /// </summary>
        private const string VALID_RPM_VERSION_START_CHARACTERS_REGEX = @"\A[^~" + 
                                                                        @"A-Za-z" + 
                                                                        @"0-9" + 
                                                                        @"]";

        /// <summary>
        /// Byte array identifying an RPM package.
        /// </summary>
        private readonly byte[] RPM_IDENTIFICATION = { 0xED, 0xAB, 0xEE, 0xDB };

        /// <summary>
        /// Type of upload state.
        /// </summary>
        private enum UploadState
        {
            /// <summary>
            /// Upload is idle and waiting for being started.
            /// </summary>
            Idle,

            /// <summary>
            /// Parameters are checked before starting an upload.
            /// </summary>
            CheckParameters,
            
            /// <summary>
            /// Connecting to the audio device.
            /// </summary>
            Connecting,

            /// <summary>
            /// Checking operating system component version before uploading.
            /// </summary>
            CheckingVersion,

            /// <summary>
            /// Starting the upload of the operating system component.
            /// </summary>
            Starting,

            /// <summary>
            /// Waiting for the operating system component update state to be reached.
            /// </summary>
            WaitingForStateUpdating,

            /// <summary>
            /// Sending upload data to the operating system component.
            /// </summary>
            SendingData,

            /// <summary>
            /// Verifying the sent data of the operating system component.
            /// </summary>
            VerifyingData,

            /// <summary>
            /// Ending the upload of the operating system component.
            /// </summary>
            Ending,

            /// <summary>
            /// Operating system component upload finished.
            /// </summary>
            Finished
        }

        /// <summary>
        /// Type of component package.
        /// </summary>
        private enum ComponentPackageType
        {
            /// <summary>
            /// Unknown package type.
            /// </summary>
            Unknown,

            /// <summary>
            /// RPM package type.
            /// </summary>
            Rpm
        }

        /// <summary>
        /// Use IP V6 or not.
        /// </summary>
        private bool m_useIpV6;

        /// <summary>
        /// Host name or IP address of device.
        /// </summary>
        private string m_hostOrIpAddress;

        /// <summary>
        /// Port of the OCA device.
        /// </summary>
        private int m_port;

        /// <summary>
        /// IP address of network interface used to connect to the device.
        /// </summary>
        private IPAddress m_localIPAddress;

        /// <summary>
        /// Connect securely using preshared master key.
        /// </summary>
        private bool m_secure;

        /// <summary>
        /// Upload data to be sent to device.
        /// </summary>
        private byte[] m_data;

        /// <summary>
        /// Expected checksum of the upload data.
        /// </summary>
        private uint m_crc;

        /// <summary>
        /// Current upload state.
        /// </summary>
        private UploadState m_uploadState;

        /// <summary>
        /// Session ID of OCA connection.
        /// </summary>
        private OcaSessionID m_ocaSessionID;

        /// <summary>
        /// The device manager proxy.
        /// </summary>
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;

        /// <summary>
        /// The firmware manager proxy.
        /// </summary>
        private OmneoFirmwareManagerProxy m_omneoFirmwareManagerProxy;

        /// <summary>
        /// OCA command handle of last asynchronous command.
        /// </summary>
        private OcaUint32 m_ocaCommandHandle;

        /// <summary>
        /// Packet number sent.
        /// </summary>
        private uint m_packetNumber;

        /// <summary>
        /// Time of starting to wait for updating state of device.
        /// </summary>
        private DateTime m_startWaitUpdatingTime = DateTime.MinValue;

        /// <summary>
        /// Number of ordinary bytes to be sent out in next packet.
        /// </summary>
        private uint m_bytesToSend;

        /// <summary>
        /// Number of ordinary bytes sent out.
        /// </summary>
        private int m_bytesSent;

        /// <summary>
        /// Time of sending add image data command.
        /// </summary>
        private DateTime m_startAddImageDataCommandTime = DateTime.MinValue;

        /// <summary>
        /// List of OCA command handles with received reponses.
        /// </summary>
        private List<uint> m_receivedResponses = new List<uint>();

        /// <summary>
        /// Firmware upload manager.
        /// </summary>
        private IFirmwareUploadManager m_firmwareUploadManager;

        /// <summary>
        /// Time of ending upload.
        /// </summary>
        private DateTime m_startEndUploadTime = DateTime.MinValue;

        /// <summary>
        /// Successful or not.
        /// </summary>
        private bool m_bFailed;
        #endregion

        #region Public events

        /// <summary>
        /// Occurs when <see cref="OperatingSystemComponentUploader"/> has an upload status change.
        /// </summary>
        public event EventHandler<UploadEventArgs> UploadStatus;

        /// <summary>
        /// Occurs when <see cref="OperatingSystemComponentUploader"/> has upload progress.
        /// </summary>
        public event EventHandler<ProgressEventArgs> UploadProgress;
        #endregion

        #region Public properties

        /// <summary>
        /// Gets the component type the <see cref="IFirmwareImageUploader"/> can upload to.
        /// </summary>
        /// <value>The component type the <see cref="IFirmwareImageUploader"/> can upload to.</value>
        public OcpComponent ComponentType
        {
            get
            {
                if (!Disposed)
                {
                    return OcpComponent.T_OS_AVB_MAC;
                }
                else
                {
                    throw new ObjectDisposedException(OBJECT_NAME);
                }
            }
        }

        /// <summary>
        /// Gets the maximum number of concurrent uploads.
        /// </summary>
        /// <value>The maximum number of concurrent uploads.</value>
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

        /// <summary>
        /// Gets or sets a property indicating whether to use IP V6.
        /// </summary>
        /// <value><c>true</c> if IP V6 shall be used; otherwise, <c>false</c>.</value>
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
        /// Gets or sets property holding the host name or IP address of the device to update.
        /// </summary>
        /// <value>Host name or IP address of the device to update.</value>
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

        /// <summary>
        /// Gets or sets property holding the port of the device to update.
        /// </summary>
        /// <value>Port of the device to update.</value>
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

        /// <summary>
        /// Gets or sets a property defining whether the connection shall be secure or not.
        /// </summary>
        /// <value><c>true</c> if connection shall be secure; otherwise <c>false</c>.</value>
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

        /// <summary>
        /// Gets or sets a property controlling the network interface to use for a connection.
        /// </summary>
        /// <value>
        /// IP address assigned to network interface for a connection.
        /// On the connecting client, this controls the network interface to use for <see cref="Connect"/>.
        /// </value>
        /// <exception cref="ObjectDisposedException">
        /// An attempt was made to acces the property on a disposed component.
        /// </exception>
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
        #endregion

        #region Public methods

        /// <summary>
        /// Initializes a new instance of the <see cref="OperatingSystemComponentUploader"/> class.
        /// </summary>
        public OperatingSystemComponentUploader()
        {
            m_ocaSessionID = OcaSessionID.Invalid;
        }

        /// <summary>
        /// Sets the data.
        /// </summary>
        /// <param name="data">Upload data.</param>
        /// <param name="crc">Crc of upload data.</param>
        public void SetData(byte[] data, int crc)
        {
            if (!Disposed)
            {
                m_data = data;
                m_crc = unchecked((uint)crc);
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Executes one upload step.
        /// </summary>
        /// <returns><c>true</c> if executed successfully; <c>false</c> otherwise.</returns>
        public bool ExecuteUploadStep()
        {
            if (!Disposed)
            {
                bool bContinue = true;

                switch (m_uploadState)
                {
                    case UploadState.Idle:
                        {
                            m_uploadState = UploadState.CheckParameters;
                            break;
                        }

                    case UploadState.CheckParameters:
                        {
                            CheckParameters();
                            break;
                        }

                    case UploadState.Connecting:
                        {
                            Connect();
                            
                            break;
                        }

                    case UploadState.CheckingVersion:
                        {
                            CheckVersion();

                            break;
                        }

                    case UploadState.Starting:
                        {
                            Start();

                            break;
                        }

                    case UploadState.WaitingForStateUpdating:
                        {
                            WaitForStateUpdating();
                            break;
                        }

                    case UploadState.SendingData:
                        {
                            SendData();
                            break;
                        }

                    case UploadState.VerifyingData:
                        {
                            VerifyData();

                            break;
                        }

                    case UploadState.Ending:
                        {
                            End();
                            break;
                        }

                    case UploadState.Finished:
                        {
                            Finish();
                            bContinue = false;
                            break;
                        }

                    default:
                        break;
                }

                return bContinue;
            }
            else
            {
                throw new ObjectDisposedException(OBJECT_NAME);
            }
        }

        /// <summary>
        /// Sets the firmware upload manager instance this object gets used from.
        /// </summary>
        /// <param name="firmwareUploadManager">Firmware upload manager.</param>
        public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }
        #endregion

        #region Protected methods
        /// <summary>
        /// Releases the unmanaged resources used and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing">
        /// True to release both managed and unmanaged resources; false to release only unmanaged resources.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (!Disposed)
                {
                    if (disposing)
                    {
                        if (m_ocaDeviceManagerProxy != null)
                        {
                            m_ocaDeviceManagerProxy.Dispose();
                        }

                        if (m_omneoFirmwareManagerProxy != null)
                        {
                            m_omneoFirmwareManagerProxy.Dispose();
                        }
                    }

                    m_ocaDeviceManagerProxy = null;
                    m_omneoFirmwareManagerProxy = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion

        #region Private methods

        /// <summary>
        /// Checks the session and parameters before starting the upload.
        /// </summary>
        private void CheckParameters()
        {
            bool bResultSuccess = true;

            // Check parameters
            if (m_data == null
                || m_data.Length == 0)
            {
                // Cannot upload empty data
                OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}", HostOrIpAddress, Port, (OmneoComponent)((ushort)ComponentType));
                bResultSuccess = false;
            }

            if (m_firmwareUploadManager == null)
            {
                // There is no upload manager for creating a device proxy
                OcfHostInterface.LogWarning("No firmware upload manager available.");
                bResultSuccess = false;
            }

            if (bResultSuccess)
            {
                // Start connect 
                NotifyUploadStatus(FirmwareUploadStatus.Connecting);
                m_uploadState = UploadState.Connecting;
            }
            else
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Connects to the device.
        /// </summary>
        private void Connect()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                // Connect to device
                OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", HostOrIpAddress, Port);
                OcaConnectParameters ocaConnectParams = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress),
                                                                                  new OcaUint16((ushort)Port),
                                                                                  SocketNetworkProtocolType.UDP,
                                                                                  m_firmwareUploadManager.GetServiceBrowser(registrationType, m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress)) as Ocp1ServiceBrowser,
                                                                                  new OcaString(HostOrIpAddress),
                                                                                  (OcaBoolean)Secure,
                                                                                  new OcaString(m_firmwareUploadManager.PskIdentity));
                m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocaConnectParams);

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
        /// Checks the version of the operating system component.
        /// </summary>
        private void CheckVersion()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                // Check currently installed version of operating system component
                ComponentPackageType packageType = DeterminePackageType();

                if (ComponentPackageType.Unknown != packageType)
                {
                    string packageName = GetPackageName(packageType);
                    string packageVersion = GetPackageVersion(packageType);

                    // We have to create a new instance of the firmware manager proxy because once we have obtained the
                    // session ID of the OCA connection we may have updated the operating system component at least once
                    // and the OCA firmware manager proxy might have gotten deleted.
                    m_omneoFirmwareManagerProxy = new OmneoFirmwareManagerProxy(m_ocaSessionID);

                    OcfHostInterface.LogInfo("Retrieving installed {0} package version on {1}:{2}", packageType, HostOrIpAddress, Port);

                    OcaString versionString;
                    OcaStatus ocaVersionRetrievingResult = ((OmneoFirmwareManagerProxy)m_omneoFirmwareManagerProxy).GetOperatingSystemComponentVersion(new OcaString(packageName), out versionString);
                    if (ocaVersionRetrievingResult == OcaStatus.OCA_STATUS_OK)
                    {
                        if (UpdateRequired(packageType, packageName, versionString.Value, packageVersion))
                        {
                            m_uploadState = UploadState.Starting;
                        }
                        else
                        {
                            m_uploadState = UploadState.Finished;
                        }
                    }
                    else
                    {
                        // Error retrieving operating system component version from device
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;
                        OcfHostInterface.LogError("Retrieving installed {0} package version on {1}:{2} failed (rc = {3})", packageType, HostOrIpAddress, Port, ocaVersionRetrievingResult);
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
                OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", registrationType, HostOrIpAddress, Port);
                m_bFailed = true;
                m_uploadState = UploadState.Finished;
            }
        }

        /// <summary>
        /// Starts the operating system component update session.
        /// </summary>
        private void Start()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                // Create device manager proxy
                m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);

                OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (OmneoComponent)((ushort)ComponentType), HostOrIpAddress, Port);
                OcaStatus startStatus = m_omneoFirmwareManagerProxy.BeginActiveImageUpdate((OcaComponent)((int)((ushort)ComponentType)));
                if (startStatus == OcaStatus.OCA_STATUS_OK)
                {
                    m_uploadState = UploadState.WaitingForStateUpdating;
                }
                else
                {
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;

                    OcfHostInterface.LogError("Starting upload {0} on {1}:{2} failed (rc = {3})", (OmneoComponent)((ushort)ComponentType), HostOrIpAddress, Port, startStatus);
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
        /// Waits for the state done of the operating system component update.
        /// </summary>
        private void WaitForStateUpdating()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                if (DateTime.MinValue == m_startWaitUpdatingTime)
                {
                    m_startWaitUpdatingTime = DateTime.Now;
                }

                DateTime now = DateTime.Now;

                // Check that connection is still open; OCA stack might have closed it due to an error
                if (OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                {
                    OcaDeviceState ocaDeviceState;
                    if (((TimeSpan)(now - m_startWaitUpdatingTime)).TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
                    {
                        OcaStatus state = m_ocaDeviceManagerProxy.GetState(out ocaDeviceState);
                        if (state == OcaStatus.OCA_STATUS_OK
                            && (((ushort)ocaDeviceState & 16) == 16)        // Updating
                            && (((ushort)ocaDeviceState & 4) != 4))         // No error
                        {
                            OcfHostInterface.LogInfo("Device state on {0}:{1} now {2}", HostOrIpAddress, Port, ocaDeviceState);
                            m_uploadState = UploadState.SendingData;
                        }
                    }
                    else
                    {
                        // Time out, abort upload
                        m_bFailed = true;
                        m_uploadState = UploadState.Finished;

                        OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}", (OmneoComponent)(ComponentType), HostOrIpAddress, Port);
                    }
                }
                else
                {
                    // Time out, abort upload
                    m_bFailed = true;
                    m_uploadState = UploadState.Finished;

                    OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}", (OmneoComponent)(ComponentType), HostOrIpAddress, Port);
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
        /// Sends the upload data to the operating system component.
        /// </summary>
        private void SendData()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                if (DateTime.MinValue == m_startAddImageDataCommandTime)
                {
                    // Register for command response of OCA AddImageData command
                    m_omneoFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;

                    // Start command
                    m_startAddImageDataCommandTime = DateTime.Now;

                    // Calculate bytes to send
                    m_bytesToSend = (uint)m_data.Length - (uint)m_bytesSent;
                    if (MAX_NUMBER_OF_BYTES_PER_PACKET < m_bytesToSend)
                    {
                        m_bytesToSend = MAX_NUMBER_OF_BYTES_PER_PACKET;
                    }

                    byte[] bytesToSend = new byte[m_bytesToSend];
                    Array.Copy(m_data, (long)m_bytesSent, bytesToSend, 0, (long)m_bytesToSend);

                    m_packetNumber++;

                    bool rc = m_omneoFirmwareManagerProxy.BeginAddImageData(m_packetNumber, new OcaBlob(bytesToSend), out m_ocaCommandHandle, IntPtr.Zero);
                    if (!rc)
                    {
                        // Failure
                        m_bFailed = true;
                        m_uploadState = UploadState.Ending;

                        OcfHostInterface.LogError("Could not asynchronously send out packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)(ComponentType), HostOrIpAddress, Port);

                        m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;

                        // Stop commanding
                        m_startAddImageDataCommandTime = DateTime.MinValue;
                    }
                }

                if (!m_bFailed)
                {
                    DateTime now = DateTime.Now;

                    // Check that connection is still open; OCA stack might have closed it due to an error
                    if (OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                    {
                        OcaStatus rc;

                        if (((TimeSpan)(now - m_startAddImageDataCommandTime)).TotalMilliseconds <= ADD_DATA_TIME_OUT)
                        {
                            // Thread safe multi command type access
                            lock (m_receivedResponses)
                            {
                                // Check if response received
                                if (m_receivedResponses.Contains(m_ocaCommandHandle))
                                {
                                    m_receivedResponses.Clear();
                                }
                                else
                                {
                                    // Wait for response
                                    return;
                                }
                            }

                            rc = m_omneoFirmwareManagerProxy.EndAddImageData(m_ocaCommandHandle);
                            if (rc == OcaStatus.OCA_STATUS_OK)
                            {
                                // Calculate progress
                                m_bytesSent += (int)m_bytesToSend;

                                NotifyUploadProgress(ProgressCalculator.CalculateProgress(0D,
                                                                                          DATA_TRANSPORT_PROGRESS_PART,
                                                                                          m_bytesSent,
                                                                                          m_data.Length));

                                // Check if all upload data got sent out
                                if (m_bytesSent == m_data.Length)
                                {
                                    m_uploadState = UploadState.VerifyingData;
                                }
                            }
                            else
                            {
                                // Failure
                                m_bFailed = true;
                                m_uploadState = UploadState.Ending;

                                OcfHostInterface.LogError("Could not send packet {0} for {1} to {2}:{3}. Result = {4}", m_packetNumber, (OmneoComponent)(ComponentType), HostOrIpAddress, Port, rc);
                            }

                            m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;

                            // Stop commanderd
                            m_startAddImageDataCommandTime = DateTime.MinValue;
                        }
                        else
                        {
                            // Time out, abort upload
                            m_bFailed = true;
                            m_uploadState = UploadState.Ending;

                            OcfHostInterface.LogError("Time out sending packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)(ComponentType), HostOrIpAddress, Port);

                            m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;

                            // Stop commanderd
                            m_startAddImageDataCommandTime = DateTime.MinValue;
                        }
                    }
                    else
                    {
                        // Time out, abort upload
                        m_bFailed = true;
                        m_uploadState = UploadState.Ending;

                        OcfHostInterface.LogError("Time out sending packet {0} for {1} to {2}:{3}", m_packetNumber, (OmneoComponent)(ComponentType), HostOrIpAddress, Port);

                        m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;

                        // Stop commanderd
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
        /// Verifies the sent upload data to the operating system component.
        /// </summary>
        private void VerifyData()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                // Start operating system component verification
                OcfHostInterface.LogInfo("Verifying {0} image on {1}:{2}", (OmneoComponent)(ComponentType), HostOrIpAddress, Port);

                OmneoCrc omneoCrc = new OmneoCrc(m_crc);
                OcaStatus verificationResult = m_omneoFirmwareManagerProxy.VerifyImage(omneoCrc);
                if (verificationResult != OcaStatus.OCA_STATUS_OK)
                {
                    m_bFailed = true;

                    OcfHostInterface.LogError("Verification of {0} on {1}:{2} failed. Result = {3}", (OmneoComponent)(ComponentType), HostOrIpAddress, Port, verificationResult);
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
        /// Ends the operating system component update session.
        /// </summary>
        private void End()
        {
            String registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
            if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(registrationType, StringComparison.OrdinalIgnoreCase))
                || (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(registrationType, StringComparison.OrdinalIgnoreCase)))
            {
                if (m_omneoFirmwareManagerProxy != null
                    && DateTime.MinValue == m_startEndUploadTime)
                {
                    // Register for command response of OCA EndImageUpdate command
                    m_omneoFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;

                    // Start command
                    m_startEndUploadTime = DateTime.Now;

                    OcfHostInterface.LogInfo("Ending upload on {0}:{1}", HostOrIpAddress, Port);

                    bool rc = m_omneoFirmwareManagerProxy.BeginEndActiveImageUpdate(out m_ocaCommandHandle, IntPtr.Zero);

                    if (!rc)
                    {
                        m_bFailed = true;
                        OcfHostInterface.LogError("Command for ending upload of {0} to {1}:{2} failed.", (OmneoComponent)(ComponentType), HostOrIpAddress, Port);
                    }
                }

                bool bResponseReceived = false;

                if (!m_bFailed)
                {
                    DateTime now = DateTime.Now;

                    if (((TimeSpan)(now - m_startEndUploadTime)).TotalMilliseconds <= (double)UPLOAD_END_TIME_OUT)
                    {
                        // Thread safe multi command type access
                        lock (m_receivedResponses)
                        {
                            // Check if response received
                            if (m_receivedResponses.Contains(m_ocaCommandHandle))
                            {
                                m_receivedResponses.Clear();
                                bResponseReceived = true;

                                OcaStatus rc = m_omneoFirmwareManagerProxy.EndEndActiveImageUpdate(m_ocaCommandHandle);
                                if (rc != OcaStatus.OCA_STATUS_OK)
                                {
                                    m_bFailed = true;
                                    OcfHostInterface.LogError("Ending upload of {0} to {1}:{2} failed. Result = {3}", (OmneoComponent)(ComponentType), HostOrIpAddress, Port, rc);
                                }
                            }
                            else
                            {
                                if (!OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
                                {
                                    m_bFailed = true;
                                    OcfHostInterface.LogError("Ending upload of {0} to {1}:{2} failed. Connection was closed by the device.", (OmneoComponent)(ComponentType), HostOrIpAddress, Port);
                                }
                                // Else wait for response
                            }
                        }
                    }
                    else
                    {
                        m_bFailed = true;
                        OcfHostInterface.LogError("Did not receive response for upload end of {0} on {1}:{2} after {3} seconds.", (OmneoComponent)(ComponentType), HostOrIpAddress, Port, UPLOAD_END_TIME_OUT / 1000);
                    }
                }

                // Finish releases the handler, both proxies and the session.
                if (m_bFailed || bResponseReceived)
                {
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
        /// Finishes the upload.
        /// </summary>
        private void Finish()
        {
            if (m_omneoFirmwareManagerProxy != null)
            {
                m_omneoFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
                m_omneoFirmwareManagerProxy.Dispose();
                m_omneoFirmwareManagerProxy = null;
            }

            if (m_ocaDeviceManagerProxy != null)
            {
                m_ocaDeviceManagerProxy.Dispose();
                m_ocaDeviceManagerProxy = null;
            }

            if (m_ocaSessionID != OcaSessionID.Invalid)
            {
                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);

                OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);

                m_ocaSessionID = OcaSessionID.Invalid;
            }

            if (m_bFailed)
            {
                NotifyUploadStatus(FirmwareUploadStatus.Failed);
            }
            else
            {
                NotifyUploadStatus(FirmwareUploadStatus.Succeeded);

                NotifyUploadProgress(100D);
            }
        }

        /// <summary>
        /// Determines the package type of the upload data related to its content independent of the name.
        /// </summary>
        /// <returns>Package type of package upload data.</returns>
        private ComponentPackageType DeterminePackageType()
        {
            ComponentPackageType packageType = ComponentPackageType.Unknown;

            if (m_data.Length > RPM_LEAD_LENGTH)
            {
                byte[] dataLeadIdentification = new byte[RPM_IDENTIFICATION.Length];
                Array.Copy(m_data, dataLeadIdentification, RPM_IDENTIFICATION.Length);

                if (dataLeadIdentification.SequenceEqual(RPM_IDENTIFICATION))
                {
                    if ((3 == m_data[RPM_MAJOR_VERSION_POSITION]
                         && ((0 == m_data[RPM_MINOR_VERSION_POSITION])
                             || (1 == m_data[RPM_MINOR_VERSION_POSITION])))
                        || ((4 == m_data[RPM_MAJOR_VERSION_POSITION])
                            && (0 == m_data[RPM_MINOR_VERSION_POSITION])))
                    {
                        // Rpm 3.0 or 3.1 or 4.0 package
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
        /// Determines the package name based on the knowledge about the structure of the different package types.
        /// </summary>
        /// <param name="packageType">Package type of package upload data.</param>
        /// <returns>Name of package of upload data.</returns>
        private string GetPackageName(ComponentPackageType packageType)
        {
            string packageName = null;

            switch (packageType)
            {
                case ComponentPackageType.Rpm:
                    {
                        string storeNameAndVersion = ReadRpmPackageNameAndVersionFromData(m_data);
                        StringBuilder packageNameFromStore = new StringBuilder();

                        // Examine if there are '-' characters in package name followed by a digit due to the hyphen being
                        // used as separator for the version parts also
                        // Could also be implemented as a Regex match with a group but this would mean more code 
                        // for checking the succeess of the match and then further operating with the group identified
                        Regex versionTagRegex = new Regex(@"^\D.*", RegexOptions.Compiled);
                        while (versionTagRegex.IsMatch(storeNameAndVersion))
                        {
                            if (0 < packageNameFromStore.Length)
                            {
                                packageNameFromStore.Append('-');
                            }
                            string versionPart = storeNameAndVersion.Substring(0, storeNameAndVersion.IndexOf('-'));
                            packageNameFromStore.Append(versionPart);
                            storeNameAndVersion = storeNameAndVersion.Remove(0, versionPart.Length + 1);
                        }
                        packageName = storeNameAndVersion.Substring(0, Math.Max(0, storeNameAndVersion.IndexOf('-')));
                        packageName = packageNameFromStore.ToString();
                        break;
                    }

                default:
                    {
                        OcfHostInterface.LogWarning("Trying to retrieve package name of unknown type of upload data for {0}:{1}", HostOrIpAddress, Port);
                        break;
                    }
            }

            OcfHostInterface.LogInfo("Package name of upload data for {0}:{1} is '{2}'", HostOrIpAddress, Port, packageName);
            return packageName;
        }

        /// <summary>
        /// Determines the version of the package based on knowledge about upload data structure.
        /// </summary>
        /// <param name="packageType">Package type of package upload data.</param>
        /// <returns>Version of package upload data.</returns>
        private string GetPackageVersion(ComponentPackageType packageType)
        {
            string packageVersion = null;

            switch (packageType)
            {
                case ComponentPackageType.Rpm:
                    {
                        string storeNameAndVersion = ReadRpmPackageNameAndVersionFromData(m_data);
                        packageVersion = storeNameAndVersion.Remove(0, GetPackageName(packageType).Length + 1).Replace("\0", "");
                        break;
                    }

                default:
                    {
                        OcfHostInterface.LogWarning("Trying to retrieve package version of unknown type of upload data for {0}:{1}", HostOrIpAddress, Port);
                        break;
                    }
            }

            OcfHostInterface.LogInfo("Package version of upload data for {0}:{1} is '{2}'", HostOrIpAddress, Port, packageVersion);
            return packageVersion;
        }

        /// <summary>
        /// Determines if an update is required to the newer version.
        /// </summary>
        /// <param name="packageType">Package type of package upload data.</param>
        /// <param name="packageName">Name of package upload data.</param>
        /// <param name="installedVersion">Currently installed version of component package.</param>
        /// <param name="newVersion">New package version.</param>
        /// <returns><c>true</c> if an update is required.</returns>
        private bool UpdateRequired(ComponentPackageType packageType, string packageName, string installedVersion, string newVersion)
        {
            bool updateRequired = false;

            OcfHostInterface.LogInfo("Checking if update is required for package {0} (type {1}) on {2}:{3}. Installed version = {4}, new version = {5}", packageName, packageType, HostOrIpAddress, Port, installedVersion, newVersion);

            switch (packageType)
            {
                case ComponentPackageType.Rpm:
                    {
                        if (!installedVersion.Equals(newVersion, StringComparison.OrdinalIgnoreCase))
                        {
                            // Compare Rpm versions
                            // Not using System.Version class since that one supports only up to four digits
                            string installedEpoch = null;
                            string installedVersionPart = null;
                            string installedRelease = null;
                            ParseRpmVersionString(installedVersion, out installedEpoch, out installedVersionPart, out installedRelease);

                            string newEpoch = null;
                            string newVersionPart = null;
                            string newRelease = null;
                            ParseRpmVersionString(newVersion, out newEpoch, out newVersionPart, out newRelease);


                            int compResult = CompareRpmVersionPart(packageName, installedEpoch, newEpoch);

                            if (0 == compResult)
                            {
                                compResult = CompareRpmVersionPart(packageName, installedVersionPart, newVersionPart);

                                if (0 == compResult)
                                {
                                    compResult = CompareRpmVersionPart(packageName, installedRelease, newRelease);

                                    if (0 < compResult)
                                    {
                                        updateRequired = true;
                                    }
                                }
                                else if (0 < compResult)
                                {
                                    updateRequired = true;
                                }
                            }
                            else if (0 < compResult)
                            {
                                updateRequired = true;
                            }
                        }

                        break;
                    }

                default:
                    {
                        OcfHostInterface.LogWarning("Trying to check if an update is required for unknown package type of upload data for package {0} on {1}:{2}", packageName, HostOrIpAddress, Port);
                        break;
                    }
            }

            OcfHostInterface.LogInfo("Update of package {0} on {1}:{2} is {3}required", packageName, HostOrIpAddress, Port, updateRequired ? string.Empty : "not ");
            return updateRequired;
        }

        /// <summary>
        /// This method sends a progress update event if a event handler was registered so far.
        /// </summary>
        /// <param name="progress">Current upload progress.</param>
        private void NotifyUploadProgress(double progress)
        {
            EventHandler<ProgressEventArgs> sendUploadProgress = UploadProgress;
            if (sendUploadProgress != null)
            {
                sendUploadProgress(this, new ProgressEventArgs(ComponentType,
                                                               HostOrIpAddress,
                                                               Port,
                                                               progress));
            }
        }

        /// <summary>
        /// This method sends a upload status update event if a event handler was registered so far.
        /// </summary>
        /// <param name="status">Upload status to be sent.</param>
        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            EventHandler<UploadEventArgs> sendUploadStatus = UploadStatus;
            if (sendUploadStatus != null)
            {
                sendUploadStatus(this, new UploadEventArgs(ComponentType,
                                                           HostOrIpAddress,
                                                           Port,
                                                           status));
            }
        }

        /// <summary>
        /// Reads the Rpm package name and version string.
        /// </summary>
        /// <param name="data">Operating system component's data.</param>
        /// <returns>Package's name and version.</returns>
        private static string ReadRpmPackageNameAndVersionFromData(byte[] data)
        {
            return Encoding.UTF8.GetString(data, RPM_NAME_POSITION, RPM_NAME_LENGTH);
        }

        /// <summary>
        /// Parses the Rpm version string.
        /// </summary>
        /// <param name="versionString">A string containing the epoch, version and release.</param>
        /// <param name="epoch">Output for the epoch part of the RPM version string.</param>
        /// <param name="version">Output for the version part of the RPM version string.</param>
        /// <param name="release">Output for the release part of the RPM version string.</param>
        private static void ParseRpmVersionString(string versionString, out string epoch, out string version, out string release)
        {
            epoch = "0";
            version = null;
            release = null;

            int epochSeparatorPosition = versionString.IndexOf(':');
            int releaseSeparatorPosition = -1;

            if (epochSeparatorPosition >= 0)
            {
                epoch = versionString.Substring(0, epochSeparatorPosition);
                releaseSeparatorPosition = versionString.IndexOf('-', epochSeparatorPosition);
            }
            else
            {
                releaseSeparatorPosition = versionString.IndexOf('-');
            }

            if (releaseSeparatorPosition >= 0)
            {
                version = versionString.Substring(epochSeparatorPosition + 1, (releaseSeparatorPosition - epochSeparatorPosition - 1));
                release = versionString.Substring(releaseSeparatorPosition + 1);
            }

            OcfHostInterface.LogInfo("Version string {0} parsed into epoch {1}, version {2} and release {3}", versionString, epoch, version, release);
        }

        /// <summary>
        /// Compares am Rpm version part with already installed Rpm version part
        /// according to Rpm package rules defined in http://fedoraproject.org/wiki/Archive:Tools/RPM/HowTo/Common
        /// </summary>
        /// <param name="packageName">Name of package to be checked. Used only for error reporting.</param>
        /// <param name="installedVersionPart">Installed Rpm version part</param>
        /// <param name="newVersionPart">New Rpm version part</param>
        /// <returns>Positive if update is required
        ///            0 or negative if no update is required</returns>
        private static int CompareRpmVersionPart(string packageName, string installedVersionPart, string newVersionPart)
        {
            int compResult = 0;

            if (string.IsNullOrWhiteSpace(installedVersionPart)
                && !string.IsNullOrWhiteSpace(newVersionPart))
            {
                compResult = 1;
            }
            else if (!string.IsNullOrWhiteSpace(installedVersionPart)
                     && string.IsNullOrWhiteSpace(newVersionPart))
            {
                compResult = -1;
            }
            else if (!string.IsNullOrWhiteSpace(installedVersionPart)
                     && !string.IsNullOrWhiteSpace(newVersionPart)
                     && !installedVersionPart.Equals(newVersionPart, StringComparison.Ordinal))
            {
                installedVersionPart = Regex.Replace(installedVersionPart, VALID_RPM_VERSION_START_CHARACTERS_REGEX, String.Empty, RegexOptions.Compiled);
                newVersionPart = Regex.Replace(newVersionPart, VALID_RPM_VERSION_START_CHARACTERS_REGEX, String.Empty, RegexOptions.Compiled);

                if (installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase)
                    && !newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                {
                    compResult = -1;
                }
                else if (!installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase)
                         && newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                {
                    compResult = 1;
                }
                else if (installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase)
                         && newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                {
                    installedVersionPart = installedVersionPart.TrimStart('~');
                    newVersionPart = newVersionPart.TrimStart('~');
                }

                if (!installedVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase)
                    && !newVersionPart.StartsWith("~", StringComparison.OrdinalIgnoreCase))
                {
                    List<string> printfelementInstalled = installedVersionPart.Split('.').ToList();
                    List<string> printfelementNew = newVersionPart.Split('.').ToList();

                    // Only loop while no update required has been determined and there are still printfelements
                    while (printfelementInstalled.Count > 0
                           && printfelementNew.Count > 0
                           && compResult == 0)
                    {
                        string printfElInstalled = printfelementInstalled[0];
                        string printfElNew = printfelementNew[0];

                        bool bIsNumeric = false;
                        if (char.IsDigit(printfElInstalled[0]))
                        {
                            bIsNumeric = true;

                            // A pure numeric element of newer package version must contain at least one digit
                            String numericPrfElNew = new String(printfElNew.TakeWhile(c => char.IsDigit(c)).ToArray());
                            if (0 == numericPrfElNew.Length)
                            {
                                compResult = -1;
                            }
                        }
                        else
                        {
                            bIsNumeric = false;

                            // A pure non-numeric element of newer package version must contain at least one non-digit
                            String nonnumericPrfElNew = new String(printfElNew.TakeWhile(c => !char.IsDigit(c)).ToArray());
                            if (0 == nonnumericPrfElNew.Length)
                            {
                                compResult = 1;
                            }
                        }

                        // String portions are not equal: Check if update required
                        if (compResult == 0)
                        {
                            // Evaluate for numeric part of Rpm string comparison
                            if (bIsNumeric)
                            {
                                // Remove all leading zeroes so that higher value can be found
                                while (printfElInstalled.Length > 1
                                       && printfElInstalled[0] == '0' && char.IsDigit(printfElInstalled[1]))
                                {
                                    printfElInstalled = printfElInstalled.Remove(0, 1);
                                }

                                while (printfElNew.Length > 1
                                       && printfElNew[0] == '0' && char.IsDigit(printfElNew[1]))
                                {
                                    printfElNew = printfElNew.Remove(0, 1);
                                }

                                // More digits make a higher value by Rpm package comparison rules thus compare length first
                                // Prerequisite is that leading zero are removed - otherwise string length is ambiguous
                                if (printfElInstalled.Length > printfElNew.Length)
                                {
                                    compResult = -1;
                                }
                                else if (printfElInstalled.Length < printfElNew.Length)
                                {
                                    compResult = 1;
                                }
                            }

                            // Actual string comparison for numerical values of same length as well as non-numerical values
                            if (compResult == 0)
                            {
                                compResult = String.CompareOrdinal(printfElNew, printfElInstalled);
                            }
                        }

                        printfelementInstalled.RemoveAt(0);
                        printfelementNew.RemoveAt(0);
                    }

                    if (compResult == 0)
                    {
                        if (printfelementInstalled.Count > 0)
                        {
                            compResult = -1;
                        }
                        else if (printfelementNew.Count > 0)
                        {
                            compResult = 1;
                        }
                    }
                }
            }

            return compResult;
        }

        /// <summary>
        /// This methods gets executed by OCA network stack on receiving of response to an OCA method command we've sent out previously.
        /// </summary>
        /// <param name="sender">OCA network stack instance.</param>
        /// <param name="e">An object containing the OCA command handle of the received method result.</param>
        private void OnOcaResponseReceived(object sender, ResponseReceivedEventArgs e)
        {
            lock (m_receivedResponses)
            {
                m_receivedResponses.Add(e.Handle);
            }
        }
        #endregion
    }
}
