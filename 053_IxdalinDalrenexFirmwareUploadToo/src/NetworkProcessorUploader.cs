/*
 * Uploads a firmware image to a device's network processor through a state machine: each
 * ExecuteUploadStep call runs one stage, and the caller keeps calling until it returns false. The
 * bytes from SetData are published under a per-host file name on the shared TftpServerHelper
 * server. The device is then asked, over an OCP or an OCA session, to fetch that file; the
 * protocol is chosen by the registration type that the upload manager reports for the host. TFTP,
 * device-state, response and connection-lost events arrive on other threads and only set fields
 * (flags, states, handles, an AutoResetEvent) that the polling steps read. After the transfer the
 * uploader waits for the device to report a non-operational state, reconnecting if the session
 * dropped, then sends an asynchronous unlock and waits for its response. Finish releases the file,
 * proxies and sessions and reports Succeeded or Failed; without SetFirmwareUploadManager the
 * registration type stays null and connecting fails.
 */
using System;
using System.Collections.Generic;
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
using Ixdalin.Omneo.FirmwareUploadTool.Upload;
using DalrenexComponent = Ixdalin.Omneo.DataTypes.OmneoComponent;
using DalrenexServiceBrowser = Ixdalin.Omneo.HostInterface.Interfaces.OmneoServiceBrowser;
using DalrenexHostInterface = Ixdalin.Omneo.HostInterface.Interfaces.OmneoHostInterface;
using Ixdalin.Omneo.FirmwareUploadTool.Upload.FpgaMicroBlaze;
using Oca.HostInterface.Interfaces;
using Oca.Occ.ControlClasses.Agents;
using Oca.Occ.ControlClasses.Workers.BlockMatrix;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.EventSubscription;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies.Events;
using Oca.Occ.Proxies.Managers;
using Oca.Occ.Proxies.Managers.Events;
using Oca.Ocf;
using Oca.Ocp1;

namespace Ixdalin.Dalrenex.FirmwareUploadTool.Upload.NetworkProcessor
{
	/// <summary>
	/// Firmware upload for the network processor of a device.
	/// </summary>
	public class NetworkProcessorUploader: BaseClass, IFirmwareImageUploader, IFirmwareUploadManagerUser
	{
		/// <summary>
		/// Name passed to each ObjectDisposedException this class throws once Disposed is true.
		/// </summary>
		private const string OBJECT_NAME = "NetworkProcessorUploader";
		private const string BASE_IMAGE_FILE_NAME = "NP";
		private const string IMAGE_FILE_NAME_EXTENSION = ".dnt";
		/// <summary>
		/// Upper bound handed to ProgressCalculator while the TFTP transfer runs; the jump to 100
		/// is reported only by Finish on success.
		/// </summary>
		private const double DATA_TRANSPORT_PROGRESS_PART = 80;
		/// <summary>
		/// Milliseconds (2 minutes) that WaitForStateUpdating allows, counted from its first call,
		/// for the TFTP server to see the device start fetching the image.
		/// </summary>
		private const int WAIT_UPDATING_TIME_OUT = 120000;
		/// <summary>
		/// Milliseconds (5 minutes), used twice: by WaitForAllDataSent from its own first call, and
		/// by Reconnect measured from m_startWaitUpdatingTime. The transfer time therefore counts
		/// against the wait after it; if the transfer ends 200 s after waiting began, Reconnect has
		/// about 100 s left.
		/// </summary>
		private const int WAIT_OPERATIONAL_TIME_OUT = 300000;
		private const byte PROGRESS_INTERVAL_PERCENTAGE = 5;
		/// <summary>
		/// Milliseconds slept between failed connect attempts; also the time WaitForAllDataSent
		/// blocks on the transfer event per step.
		/// </summary>
		private const int CONNECT_RETRY_DELAY = 10000;
		/// <summary>
		/// Connect gives up once m_connectRetry has reached this count. Failing attempts 1 to 15
		/// each sleep CONNECT_RETRY_DELAY, so the 16th failing call ends the upload after about 150
		/// s of sleeping.
		/// </summary>
		private static int MAX_RETRIES_CONNECT = 15;

		/// <summary>
		/// Stages of ExecuteUploadStep in the order a successful upload passes them; a failure in
		/// any stage jumps straight to Finished.
		/// </summary>
		private enum UploadState
		{
			Idle,
			Connecting,
			Starting,
			WaitingForStateUpdating,
			/// <summary>
			/// Waiting for the TFTP finished signal for this uploader's image file.
			/// </summary>
			WaitingForAllDataSent,
			/// <summary>
			/// After the transfer: watches the device state, rebuilds a dropped session and
			/// performs the closing unlock.
			/// </summary>
			Reconnecting,
			Finished
		}

		private bool m_useIpV6;						   // Use IP version 6?
		private string m_hostOrIpAddress;				   // Hostname or IP address of NP
		private int m_port;							   // Port number of NP
		/// <summary>
		/// Local address on which Start asks the shared TFTP server to run.
		/// </summary>
		private IPAddress m_localIPAddress;
		private bool m_secure;						   // Make connection using secure channel
		/// <summary>
		/// Holds the array reference given to SetData; a null or empty array makes every Connect
		/// attempt fail.
		/// </summary>
		private byte[] m_data;					   // Encoded data from NP image binary file
		private UploadState m_uploadState;			   // Current upload state
		/// <summary>
		/// Set only when StartUsingServer succeeded, so Finish detaches the session handlers and
		/// stops using the server only in that case.
		/// </summary>
		private bool m_bTftpServerInUse;				   // Indicate that we hooked up the session events
		/// <summary>
		/// SessionID.INVALID when not connected; OnOcpConnectionLost resets it, and Reconnect then
		/// rebuilds the connection.
		/// </summary>
		private SessionID m_ocpSessionID;				   // Session ID
		/// <summary>
		/// Start disconnects this session once the update has begun, so Reconnect opens a new one.
		/// </summary>
		private OcaSessionID m_ocaSessionID;
		private string m_imageFileName;				   // Device specific image file name on TFTP server
		/// <summary>
		/// Set by OnSessionFinished on a TFTP thread and consumed by WaitForAllDataSent; as an
		/// AutoResetEvent it holds at most one pending signal.
		/// </summary>
		private readonly AutoResetEvent m_dataTransferFinished = new AutoResetEvent(false);
		/// <summary>
		/// Written before the event is set, so the waiting step reads the matching result after it
		/// wakes.
		/// </summary>
		private TftpFinishedEventArgs.TftpFinishedState m_dataTransferFinishedState;
		/// <summary>
		/// MinValue means the wait has not started yet; each wait step stamps its own start time on
		/// its first call.
		/// </summary>
		private DateTime m_startWaitUpdatingTime = DateTime.MinValue;
		private DateTime m_startTransferTime = DateTime.MinValue;
		/// <summary>
		/// MinValue means no unlock command is outstanding. Reconnect sets it when BeginUnlock is
		/// sent and clears it on a response or timeout, and this value picks which of its two
		/// phases runs.
		/// </summary>
		private DateTime m_startCommandTime = DateTime.MinValue;
		private OcpDeviceManagerProxy m_ocpDeviceManagerProxy;
		private OcpFirmwareManagerProxy m_ocpFirmwareManagerProxy;
		private OcaDeviceManagerProxy m_ocaDeviceManagerProxy;
		private OcaFirmwareManagerProxy m_ocaFirmwareManagerProxy;
		private OcaSubscriptionManagerProxy m_ocaSubscriptionManagerProxy;
		/// <summary>
		/// Set by any failing stage before it moves to Finished; Finish turns it into the Failed
		/// status.
		/// </summary>
		private bool m_bFailed = false;
		/// <summary>
		/// Set by the failsafe discovery event; the next ExecuteUploadStep aborts the upload.
		/// </summary>
		private bool m_bFailSafe = false;
		/// <summary>
		/// Becomes true after a successful GetState in Reconnect; from then on the state delivered
		/// by events is checked before polling. Cleared when BeginUnlock fails.
		/// </summary>
		private bool m_bTrustEvents = false;
		/// <summary>
		/// Handle of the outstanding asynchronous OCP unlock, looked up in the handles that
		/// OnOcpResponseReceived collects.
		/// </summary>
		private uint m_ocpCommandHandle = 0;
		private OcaUint32 m_ocaCommandHandle = 0;  
		/// <summary>
		/// Response handles delivered on other threads; every access locks the list itself, and
		/// Reconnect clears it once the awaited handle is found.
		/// </summary>
		private readonly List<uint> m_receivedOcpResponses = new List<uint>();
		private readonly List<OcaUint32> m_receivedOcaResponses = new List<OcaUint32>();
		/// <summary>
		/// Comes from the upload manager and selects the OCP or OCA branch in Connect, Start and
		/// Reconnect. Any other value ends the upload as failed, in Connect only after its retries.
		/// </summary>
		private string m_registrationType;
		private string m_domainName;
		private IFirmwareUploadManager m_firmwareUploadManager;

		/// <summary>
		/// Latest OCP device state as reported by the event.
		/// </summary>
		private OcpDeviceState m_ocpDeviceState = OcpDeviceState.None;

		/// <summary>
		/// Latest OCA device state as reported by the event.
		/// </summary>
		private OcaDeviceState m_ocaDeviceState = OcaDeviceState.None;

		/// <summary>
		/// Count number of connection retries on the current update step.
		/// </summary>
		private int m_connectRetry = 0;

		/// <summary>
		/// Indicates if the TFTP server has detected an ongoing transfer.
		/// </summary>
		private bool m_bTftpProgressDetect = false;

		/// <summary>
		/// Local object that receives the device manager's property-changed notifications for the
		/// OCA subscription made in Reconnect.
		/// </summary>
		private OcaDeviceManagerEventHandler m_ocaDeviceManagerEventHandler;
		/// <summary>
		/// Event and callback method of that subscription, kept so Finish can remove it from the
		/// device.
		/// </summary>
		private OcaEvent m_ocaEvent;
		private OcaMethod m_method;

		/// <summary>
		/// Occurs when the status of the uploader changes.
		/// </summary>
		public event EventHandler<UploadEventArgs> UploadStatus;

		/// <summary>
		/// Occurs when the upload progress (percentage of the image file that has been uploaded) changes.
		/// </summary>
		public event EventHandler<ProgressEventArgs> UploadProgress;

		#region Constructor(s)

		/// <summary>
		/// Default constructor.
		/// </summary>
		public NetworkProcessorUploader()
		{
		}

		#endregion

		#region Destructor

		/// <summary>
		/// Releases any unmanaged resources occupied by this
		/// uploader
		/// </summary>
		/// <param name="disposing">Are we explicitly disposing?</param>
		protected override void Dispose(bool disposing)
		{
			// Releases handlers and proxies that are still held if Finish did not run; Finish
			// nulls each proxy it disposes, so the checks below skip those.
			try
			{
				if (!Disposed)
				{
					// Unhooks from the shared controller instances so their events no longer reach
					// this uploader.
					OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
					OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;
					OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;

					if (m_ocpFirmwareManagerProxy != null)
					{
						m_ocpFirmwareManagerProxy.Dispose();
					}

					if (m_ocaDeviceManagerEventHandler != null)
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

					if (m_ocpDeviceManagerProxy != null)
					{
						m_ocpDeviceManagerProxy.Dispose();
					}

					// The transfer event is closed only here; Finish leaves it open.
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
				// Runs even if one of the disposals above throws, so the base class's disposal
				// still happens.
				base.Dispose(disposing);
			}
		}

		#endregion

		#region Public Properties

		/// <summary>
		/// Get the OCP component type.
		/// </summary>
		public OcpComponent ComponentType
		{
			get
			{
				if (!Disposed)
				{
					return OcpComponent.NetworkProcessor;
				}
				throw new ObjectDisposedException(OBJECT_NAME);
			}
		}

		/// <summary>
		/// Get the maximum allowed concurrent uploads.
		/// </summary>
		public int MaximumConcurrentUploads
		{
			get
			{
				if (!Disposed)
				{
					// Up to 100 network processor uploads may run together; the per-host TFTP file
					// name keeps them apart on the shared server.
					return 100;
				}
				throw new ObjectDisposedException(OBJECT_NAME);
			}
		}

		/// <summary>
		/// Set/get indication to use IP version 6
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
		/// Set/get host name or IP address of device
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
					// Used for connecting, for building the TFTP file name and for matching
					// failsafe discovery events for this device.
					m_hostOrIpAddress = value;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
		}

		/// <summary>
		/// Set/get port number of device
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
		/// Set/get localIP address to bind for TFTP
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
		/// Set/get indication if we are going to secure this connection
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

		#region Public Events

		/// <summary>
		/// Set the binary data to be uploaded
		/// </summary>
		/// <param name="data">binary data</param>
		/// <param name="crc">data checksum</param>
		public void SetData(byte[] data, int crc)
		{
			if (!Disposed)
			{
				// Only the reference is stored; Connect checks that it is non-empty, and Start
				// registers it with the TFTP server.
				m_data = data;
			}
			else
			{
				throw new ObjectDisposedException(OBJECT_NAME);
			}
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Executes an upload step to upload the network processor image. Each call of this method should be followed by a
		/// wait for the IUploader.OperationCompleted event. The first call to this method should be made when the Upload status is Idle.
		/// </summary>
		/// <returns>True if OperationCompleted event is expected after this method call, false otherwise.</returns>
		public bool ExecuteUploadStep()
		{
			if (!Disposed)
			{
				// Only the Finished branch sets this to false; every other stage returns true so
				// the caller steps again.
				bool bContinue = true;
				// Checked before the switch, so a failsafe report aborts from any stage and Finish
				// runs in this same call.
				if (m_bFailSafe)
				{
					m_bFailed = true;
					m_uploadState = UploadState.Finished;
					OcfHostInterface.LogError("Device {0} in failsafe, aborting NP uploader", this.HostOrIpAddress);
				}

				switch (m_uploadState)
				{
					case UploadState.Idle:
						{
							// Idle only reports InProgress and wires up handlers; the first
							// network work happens on the next call.
							NotifyUploadStatus(FirmwareUploadStatus.InProgress);
							// The connection-lost handlers invalidate the stored session ID, which
							// is how Reconnect detects a dropped link.
							OcpCommandHandlerController.Instance.ConnectionLost += OnOcpConnectionLost;
							OcaCommandHandlerController.Instance.ConnectionLost += OnOcaConnectionLost;
							if (m_firmwareUploadManager != null)
							{
								// Without a manager the registration type stays null, and Connect
								// treats it as unknown.
								m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(this.HostOrIpAddress);
								m_domainName = m_firmwareUploadManager.GetDeviceDomainName(this.HostOrIpAddress);
								// Lets a failsafe announcement for this host abort the upload; the
								// Finished branch removes the handler again.
								m_firmwareUploadManager.FailsafeDeviceDiscovered+= OnFailsafeDeviceDiscovered;
							}
							m_uploadState = UploadState.Connecting;
							break;
						}
					case UploadState.Connecting:
						{
							// The state stays Connecting while attempts fail and retries remain.
							Connect();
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

					case UploadState.WaitingForAllDataSent:
						{
							WaitForAllDataSent();
							break;
						}

					case UploadState.Reconnecting:
						{
							Reconnect();
							break;
						}

					case UploadState.Finished:
						{
							if (m_firmwareUploadManager != null)
							{
								m_firmwareUploadManager.FailsafeDeviceDiscovered -= OnFailsafeDeviceDiscovered;
							}
							Finish();
							// Returning false tells the caller that no step follows Finish.
							bContinue = false;
							break;
						}

				}

				return bContinue;
			}
			throw new ObjectDisposedException(OBJECT_NAME);
		}

		#endregion

		#region Internal Methods

		private void Connect()
		{
			// Outcome of this attempt; false leads to the retry logic at the end rather than an
			// immediate failure.
			bool connectionSucceeded = true;
			// Missing data is treated like a failed connection, so the upload still waits through
			// all retry delays before failing.
			if (m_data == null || m_data.Length == 0)
			{
				OcfHostInterface.LogWarning("No data to be sent to {0}:{1} for component {2}",
											this.HostOrIpAddress, this.Port, (DalrenexComponent)this.ComponentType);
				connectionSucceeded = false;
			}

			if (connectionSucceeded)
			{
				#region OCP1 connect
				// OCP registration types, matched case-insensitively.
				if (("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)) ||
					("_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)))
				{
					OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", this.HostOrIpAddress, this.Port);
					IServiceBrowser serviceBrowser = null;
					if (m_firmwareUploadManager != null)
					{
						// Null when there is no manager or it returns a browser of another type.
						serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
					}
					m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
					//to wait for tcp connection
					Thread.Sleep(1000);

					// An INVALID ID from the controller means the connection could not be made.
					if (SessionID.INVALID != m_ocpSessionID)
					{
						OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocpSessionID);
					}
					else
					{
						OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}", Secure ? "secure" : "insecure", this.HostOrIpAddress, this.Port);
						connectionSucceeded = false;
					}
				}
				#endregion

				#region OCA connect
				else if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)) ||
						 (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)))
				{
					// The OCA path proves the link by reading the device state as well as
					// connecting.
					OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2} retry {3}", Secure ? " secure" : "n insecure", this.HostOrIpAddress, this.Port, m_connectRetry);
					m_ocaSessionID = OcaSessionID.Invalid;
					// The default PSK identity is used when there is no manager.
					string pskIdentity = DalrenexHostInterface.DefaultPskIdentity;
					if (m_firmwareUploadManager != null)
					{
						pskIdentity = m_firmwareUploadManager.PskIdentity;
					}
					else
					{
						OcfHostInterface.LogWarning("Firmware manager == NULL");
					}
					
					// The host string fills both string slots, and the service browser slot is
					// null here, unlike the reconnect in Reconnect.
					Ocp1ConnectParameters ocp1ConnectParameters = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress),
																							 (OcaUint16)Port,
																							 SocketNetworkProtocolType.Tcp,
																							 null,
																							 new OcaString(HostOrIpAddress),
																							 Secure,
																							 new OcaString(pskIdentity));

					m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocp1ConnectParameters);

					Thread.Sleep(1000);

					if (OcaSessionID.Invalid != m_ocaSessionID)
					{
						OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocaSessionID);
						// Reset before the query so a failed query leaves no stale state.
						m_ocaDeviceState = OcaDeviceState.None;
						m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);
						OcaDeviceState deviceState;
						// A failed GetState counts as a failed connection even though a session
						// exists.
						OcaStatus result = m_ocaDeviceManagerProxy.GetState(out deviceState);

						if (OcaStatus.Ok == result)
						{
							OcfHostInterface.LogInfo("Device state {0} - {1}:{2}", deviceState, this.HostOrIpAddress, this.Port);
							m_ocaDeviceState = deviceState;
						}
						else
						{
							OcfHostInterface.LogInfo("Device state failed rc={0} - {1}:{2}", result, this.HostOrIpAddress, this.Port);
							connectionSucceeded = false;
						}
						// On failure the proxy and session are released, so the next attempt
						// starts from nothing.
						if (!connectionSucceeded)
						{
							// Failure destroy device proxy
							m_ocaDeviceManagerProxy.Dispose();
							m_ocaDeviceManagerProxy = null;
							OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
							m_ocaSessionID = OcaSessionID.Invalid;
						}
					}
					else
					{
						connectionSucceeded = false;
					}
				}
				#endregion

				else
				{
					OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, this.HostOrIpAddress, this.Port);
					connectionSucceeded = false;
				}
			}

			if (connectionSucceeded)
			{
				// Cleared on success; only Connect uses this counter.
				m_connectRetry = 0; // Reset retry count.
				m_uploadState = UploadState.Starting;
			}
			else
			{
				// The counter runs 1 to 15 with a sleep after each failure; the next failure after
				// that marks the upload failed.
				if (m_connectRetry < MAX_RETRIES_CONNECT)
				{
					m_connectRetry++;
					// The delay and the attempt number are both printed.
					OcfHostInterface.LogError("Wait {0}ms for next connect attempt {1} on {2}:{3}", CONNECT_RETRY_DELAY, m_connectRetry, this.HostOrIpAddress, this.Port);
					// Blocks the calling thread for the whole delay; the state stays Connecting,
					// so the next step tries again.
					Thread.Sleep(CONNECT_RETRY_DELAY);
				}
				else
				{
					m_bFailed = true;
					m_uploadState = UploadState.Finished;
				}

			}
		}

		/// <summary>
		/// Publishes the image on the TFTP server and asks the device to fetch it, under a firmware
		/// manager lock; the OCP and OCA branches differ in the request used and in the session
		/// handling afterwards.
		/// </summary>
		private void Start()
		{
			if (("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)) ||
				("_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)))
			{
				m_ocpDeviceState = OcpDeviceState.None;
				OcfHostInterface.LogInfo("Create proxies for {0}:{1} with sessionID: {2}", this.HostOrIpAddress, this.Port, m_ocpSessionID);

				// Its StateChanged events keep m_ocpDeviceState current for Reconnect.
				m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(m_ocpSessionID, true);
				m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;

				m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(m_ocpSessionID, false);

				// The session handlers are hooked and m_bTftpServerInUse is set only when the
				// server could be used.
				bool continueOperation = TftpServerHelper.StartUsingServer(m_localIPAddress, 5);
				if (continueOperation)
				{
					TftpServerHelper.SessionProgress += OnSessionProgress;
					TftpServerHelper.SessionFinished += OnSessionFinished;
					m_bTftpServerInUse = true;
				}
				else
				{
					OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
				}

				if (continueOperation)
				{
					OcpDeviceState deviceState;
					OcpStatus result = m_ocpDeviceManagerProxy.GetState(out deviceState);
					if (OcpStatus.Ok == result)
					{
						m_ocpDeviceState = deviceState;
					}
					// Continues only if GetState succeeded and the state has the None or Idle
					// flag. When that check passes, a Failsafe flag only produces a warning and
					// the update still starts.
					if ((OcpStatus.Ok != result) ||
						(!m_ocpDeviceState.HasFlag(OcpDeviceState.None) && (!m_ocpDeviceState.HasFlag(OcpDeviceState.Idle))))
					{
						continueOperation = false;
						OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Device state request return code {3} and state {4}",
												  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, result, m_ocpDeviceState);
					}
					else if ((OcpStatus.Ok == result) &&
							 (m_ocpDeviceState.HasFlag(OcpDeviceState.Failsafe)))
					{

						OcfHostInterface.LogWarning("Device {0}:{1} state is {2}. Attempting device recovery", this.HostOrIpAddress, this.Port, m_ocpDeviceState);
					}
				}

				if (continueOperation)
				{
					// Builds a per-host name: 'NP', the host with '.' and ':' replaced by '_',
					// then '.dnt', lowercased. For example, fe80::1 gives npfe80__1.dnt.
					m_imageFileName = String.Concat(BASE_IMAGE_FILE_NAME, HostOrIpAddress.Replace('.', '_').Replace(':', '_'), IMAGE_FILE_NAME_EXTENSION).ToLowerInvariant();
					// The result of AddData decides whether the update request is sent.
					continueOperation = TftpServerHelper.AddData(m_imageFileName, m_data);
					OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
				}

				if (continueOperation)
				{
					OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);

					// The lock is taken before the update starts and released here only if the
					// start request fails. On success it stays held until the unlock that
					// Reconnect sends after the transfer.
					OcpStatus result = m_ocpFirmwareManagerProxy.Lock();
					if (OcpStatus.Ok == result)
					{
						result = m_ocpFirmwareManagerProxy.BeginCAPModuleUpdate(
														TftpServerHelper.ServerEndPoint, m_imageFileName);
						if (OcpStatus.Ok != result)
						{
							m_ocpFirmwareManagerProxy.Unlock();
						}
					}
					else
					{
						continueOperation = false;
						OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. FirmwareManager is locked by other controller.",
												  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, result);
					}

					// Covers both a refused lock and a failed start request, because result holds
					// the return code of whichever call ran last.
					if (result != OcpStatus.Ok)
					{
						continueOperation = false;
						OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3}",
												  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, result);
					}
				}

				if (continueOperation)
				{
					m_uploadState = UploadState.WaitingForStateUpdating;
				}
				else
				{
					m_bFailed = true;
					m_uploadState = UploadState.Finished;
				}
			}
			else if ((FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)) ||
					 (FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase)))
			{
				// The OCA path uses the same TFTP setup but sends a component-specific passive
				// update request.
				bool continueOperation = TftpServerHelper.StartUsingServer(m_localIPAddress, 5);
				if (continueOperation)
				{
					TftpServerHelper.SessionProgress += OnSessionProgress;
					TftpServerHelper.SessionFinished += OnSessionFinished;
					m_bTftpServerInUse = true;
				}
				else
				{
					OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. TFTP server not available.", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
				}

				if (continueOperation)
				{
					m_imageFileName = String.Concat(BASE_IMAGE_FILE_NAME, HostOrIpAddress.Replace('.', '_').Replace(':', '_'), IMAGE_FILE_NAME_EXTENSION).ToLowerInvariant();
					continueOperation = TftpServerHelper.AddData(m_imageFileName, m_data);
					OcfHostInterface.LogInfo("Registered file '{0}' in TFTP server", m_imageFileName);
				}

				if (continueOperation)
				{
					// Created on the session that Connect opened and checked.
					m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(m_ocaSessionID);

					OcfHostInterface.LogInfo("Starting {0} upload to {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);

					// The device is given the address and port of the server's actual endpoint.
					OcaUint16 tftpPort = (OcaUint16)TftpServerHelper.ServerEndPoint.Port;
					OcaString ipAddress = new OcaString(TftpServerHelper.ServerEndPoint.Address.ToString());
					Ocp1NetworkAddress tftpServerAddress = new Ocp1NetworkAddress(ipAddress, tftpPort);
					OcaString imageFile = new OcaString(m_imageFileName);

					OcaStatus result = m_ocaFirmwareManagerProxy.Lock();
					if (OcaStatus.Ok == result)
					{
						result = m_ocaFirmwareManagerProxy.BeginPassiveComponentUpdate((OcaComponent)this.ComponentType, tftpServerAddress, imageFile);
						if (OcaStatus.Ok != result)
						{
							m_ocaFirmwareManagerProxy.Unlock();
						}
					}
					else
					{
						continueOperation = false;
						OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. FirmwareManager locked by other controller",
												  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, result);
					}

					if (result != OcaStatus.Ok)
					{
						continueOperation = false;
						OcfHostInterface.LogError("Uploading could not be started for {0} on {1}:{2}. Start request return code {3}",
												  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, result);
					}
				}

				// Once the update has started, the OCA proxies and session are released. Reconnect
				// later finds the session invalid and opens a new one with an event subscription.
				if (continueOperation)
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
					OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
					m_ocaSessionID = OcaSessionID.Invalid;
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
				OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, this.HostOrIpAddress, this.Port);
				m_bFailed = true;
				m_uploadState = UploadState.Finished;
			}

		}

		private void OnOcpDeviceStateChanged(object sender, OcpDeviceManagerProxy.StateChangedEventArgs e)
		{
			OcfHostInterface.LogInfo("OCP State change event received from {0} for session {1} state {2}", HostOrIpAddress, e.SessionID, e.State);

			// Events for other sessions are ignored; the mismatch is logged only while this
			// uploader holds a valid session.
			if (m_ocpSessionID == e.SessionID)
			{
				m_ocpDeviceState = e.State;
			}
			else if (SessionID.INVALID != m_ocpSessionID)
			{
				OcfHostInterface.LogWarning("OCP State change received from {0} for session {1} where {2} expected", HostOrIpAddress, e.SessionID, m_ocpSessionID);
			}
		}

		private void OnOcaDeviceManagerStateChanged(object sender, OcaDeviceManagerStateChangedEventArgs e)
		{
			OcfHostInterface.LogInfo("OCA State change event received from {0} for session {1} state {2}", HostOrIpAddress, e.SessionID, e.DeviceState);

			// Same filtering as the OCP handler: only this uploader's current session updates the
			// stored state.
			if (m_ocaSessionID == e.SessionID)
			{
				m_ocaDeviceState = e.DeviceState;
			}
			else if (OcaSessionID.Invalid != m_ocaSessionID)
			{
				OcfHostInterface.LogWarning("OCA State change received from {0} for session {1} where {2} expected", HostOrIpAddress, e.SessionID, m_ocaSessionID);
			}
		}

		private void OnOcpResponseReceived(object sender, Ixdalin.CAP.OCP.ResponseReceivedEventArgs e)
		{
			// Locked because Reconnect reads and clears the list on the stepping thread while this
			// runs on the controller's thread.
			lock (m_receivedOcpResponses)
			{
				// Track for the first event arrival the second event can go unnoticed.
				m_receivedOcpResponses.Add(e.Handle);
			} // lock
		}

		private void OnOcaResponseReceived(object sender, Oca.Occ.Proxies.ResponseReceivedEventArgs e)
		{
			// Attached to the OCA firmware manager proxy only while an unlock response is awaited.
			lock (m_receivedOcaResponses)
			{
				// Track for the first event arrival the second event can go unnoticed.
				m_receivedOcaResponses.Add(e.Handle);
			} // lock
		}

		private void WaitForStateUpdating()
		{
			// Stamped on the first call and never reset, so the 2-minute limit spans all calls in
			// this state, and Reconnect later measures from the same time.
			if (DateTime.MinValue == m_startWaitUpdatingTime)
			{
				m_startWaitUpdatingTime = DateTime.Now;
			}
			DateTime CurrentTime = DateTime.Now;

			TimeSpan elapsedTime = CurrentTime - m_startWaitUpdatingTime;		// Get number of msecs elapsed

			// Check if wait is within timeout
			if (elapsedTime.TotalMilliseconds <= WAIT_UPDATING_TIME_OUT)
			{
				// Moves on as soon as the TFTP server has reported progress for this file; the
				// device state is not consulted here.
				if (m_bTftpProgressDetect)
				{
					m_uploadState = UploadState.WaitingForAllDataSent;
					OcfHostInterface.LogInfo("Tftp session in progress {0} on {1}:{2}",(DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
				}
				else
				{
					// A short pause so repeated steps do not spin.
					Thread.Sleep(500);
				}
				// Stay in this state
			}
			else
			{
				m_bFailed = true;
				m_uploadState = UploadState.Finished;
				OcfHostInterface.LogError("Device not in updating state to upload {0} on {1}:{2}, state is {3} for session {4}",
										  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, m_ocpDeviceState, m_ocpSessionID);
			}

		}

		private void WaitForAllDataSent()
		{
			// Uses its own start time, so the 5-minute limit counts from the first call in this
			// state.
			if (DateTime.MinValue == m_startTransferTime)
			{
				m_startTransferTime = DateTime.Now;
			}
			DateTime CurrentTime = DateTime.Now;

			double elapsedTime = (CurrentTime - m_startTransferTime).TotalMilliseconds;		// Get number of msecs elapsed

			// Check if wait is within timeout
			if (elapsedTime <= WAIT_OPERATIONAL_TIME_OUT)
			{
				// Blocks up to 10 s per step, and a timeout simply returns so the next step waits
				// again; about 30 such steps use up 300000 ms. Only a Success result moves on to
				// Reconnecting, and any other finished state fails the upload.
				if (m_dataTransferFinished.WaitOne(CONNECT_RETRY_DELAY))
				{

					// Transfer finished
					if (m_dataTransferFinishedState == TftpFinishedEventArgs.TftpFinishedState.Success)
					{
						// Next state
						m_uploadState = UploadState.Reconnecting;
						OcfHostInterface.LogInfo("Sending data finished to upload {0} on {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
					}
					else
					{
						m_bFailed = true;
						m_uploadState = UploadState.Finished;
						OcfHostInterface.LogError("Sending data finished to upload {0} on {1}:{2} with error code {3}",
												  (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port, m_dataTransferFinishedState);
					}
				}
				else
				{
					// Stay in this state
				}
			}
			else
			{
				m_bFailed = true;
				m_uploadState = UploadState.Finished;
				OcfHostInterface.LogError("Data not sent in time to upload {0} on {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
			}

		}

		private void Reconnect()
		{
			if ("_ocp._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
				"_ocp-updt._tcp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
			{
				#region OCP updating
				// Phase one (no unlock outstanding) waits for a state without the Operational
				// flag, rebuilding a dropped session, then sends an asynchronous unlock. Phase two
				// waits for that unlock's response.
				bool reconnect = false;
				if (m_startCommandTime == DateTime.MinValue)
				{
					DateTime currentTime = DateTime.Now;
					TimeSpan elapsedTime = currentTime - m_startWaitUpdatingTime;		// Get number of msecs elapsed

					// Measured from m_startWaitUpdatingTime, the start of the earlier wait, not
					// from entering this state.
					if (elapsedTime.TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
					{
						// Determine device state
						if (m_bTrustEvents)
						{
							// Trust the event on device state
							if (!m_ocpDeviceState.HasFlag(OcpDeviceState.Operational))
							{
								// With events trusted, a non-Operational state delivered by an
								// event triggers the unlock without a round trip to the device.
								OcfHostInterface.LogInfo("EVENT: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
								reconnect = true;
							}
						}
						// Otherwise a valid session is polled with GetState, and a successful poll
						// switches to trusting events for later calls.
						if (!reconnect)
						{
							// Check if there is a reconnect requested
							if (SessionID.INVALID != m_ocpSessionID && OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
							{
								OcpDeviceState deviceState;
								OcpStatus result = m_ocpDeviceManagerProxy.GetState(out deviceState);
								if (OcpStatus.Ok == result)
								{
									// Trust the device state to be up to date
									m_ocpDeviceState = deviceState;
									m_bTrustEvents = true;

									if (!m_ocpDeviceState.HasFlag(OcpDeviceState.Operational))
									{
										OcfHostInterface.LogInfo("ACTIVE: OcpDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocpDeviceState);
										reconnect = true;
									}
								}
								if (!reconnect)
								{
									Thread.Sleep(500);
								}
							}
							else
							{
								// The session dropped: proxies and the old session are torn down
								// and a new connection is made; the new session is first polled on
								// the next call.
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
									OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocpSessionID);
									m_ocpSessionID = SessionID.INVALID;
								}

								OcfHostInterface.LogInfo("Connection lost, trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", this.HostOrIpAddress, this.Port);
								IServiceBrowser serviceBrowser = null;
								if (m_firmwareUploadManager != null)
								{
									serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as IServiceBrowser;
								}
								m_ocpSessionID = OcpCommandHandlerController.Instance.Connect(HostOrIpAddress, (ushort)Port, Secure, false, serviceBrowser);
								Thread.Sleep(1000);
								if (SessionID.INVALID != m_ocpSessionID)
								{
									OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocpSessionID);
									m_ocpDeviceManagerProxy = new OcpDeviceManagerProxy(m_ocpSessionID, true);
									m_ocpDeviceManagerProxy.StateChanged += OnOcpDeviceStateChanged;
									m_ocpFirmwareManagerProxy = new OcpFirmwareManagerProxy(m_ocpSessionID, false);
								}
								else
								{
									OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}", Secure ? "secure" : "insecure", this.HostOrIpAddress, this.Port);
								}
							}
						}

						if (reconnect)
						{
							// Removing before adding stops the handler from being attached twice
							// when this branch runs again after a failed BeginUnlock or a timeout.
							OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
							OcpCommandHandlerController.Instance.ResponseReceived += OnOcpResponseReceived;
							// Setting the time sends the next call into phase two. A failed
							// BeginUnlock clears it and stops trusting events, so the next call
							// polls the device again.
							m_startCommandTime = DateTime.Now;
							bool result = m_ocpFirmwareManagerProxy.BeginUnlock(out m_ocpCommandHandle, IntPtr.Zero);
							if (!result)
							{
								m_startCommandTime = DateTime.MinValue;
								OcfHostInterface.LogWarning("ACTIVE: Unable to unlock OcpFirmwareManager with session {0} on {1}:{2} device state now {3}",
															m_ocpSessionID, HostOrIpAddress, Port, m_ocpDeviceState);
								m_bTrustEvents = false;
							}
						}
					}
					else
					{
						m_bFailed = true;
						m_uploadState = UploadState.Finished;
						OcfHostInterface.LogError("Device not in operational state in time after upload {0} on {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
					}
				}
				else
				{
					// Phase two: the response must arrive while the session is valid and within
					// 360000 ms (6 minutes) of sending. Otherwise the time is cleared and phase
					// one runs again, still bound by the 5-minute limit.
					DateTime currentTime = DateTime.Now;

					// Check response to unlock
					if (OcpCommandHandlerController.Instance.IsSessionIDValid(m_ocpSessionID))
					{
						if ((currentTime - m_startCommandTime).TotalMilliseconds <= 360000)
						{

							lock (m_receivedOcpResponses)
							{
								// Other recorded handles are dropped with the list once the
								// awaited one is seen.
								if (m_receivedOcpResponses.Contains(m_ocpCommandHandle))
								{
									m_receivedOcpResponses.Clear();

									// A non-Ok result marks the upload failed but still ends
									// through Finished and Finish.
									OcpStatus unlockStatus = m_ocpFirmwareManagerProxy.EndUnlock(m_ocpCommandHandle);
									if (unlockStatus != OcpStatus.Ok)
									{
										m_bFailed = true;
										OcfHostInterface.LogInfo("Failed to unlock, response {0} for {1} on {2}:{3}", unlockStatus, (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
									}
									else
									{
										OcfHostInterface.LogInfo("Did unlock (response {0}) for {1} on {2}:{3}", unlockStatus, (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
									}
									OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
									m_startCommandTime = DateTime.MinValue;
									m_uploadState = UploadState.Finished;
								} // if
							} // lock
						}
						else
						{
							OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
							m_startCommandTime = DateTime.MinValue;
						}
					}
					else
					{
						// A session that became invalid while waiting is treated like a timeout,
						// so phase one runs next and reconnects.
						OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
						m_startCommandTime = DateTime.MinValue;
					}
				} // else
				#endregion
			}
			else if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
					 FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
			{
				#region OCA updating
				// The same two phases as the OCP branch; the OCA reconnect also sets up a
				// subscription for state changes.
				bool reconnect = false;
				if (DateTime.MinValue == m_startCommandTime)
				{
					DateTime currentTime = DateTime.Now;
					TimeSpan elapsedTime = currentTime - m_startWaitUpdatingTime;		// Get number of msecs elapsed

					if (elapsedTime.TotalMilliseconds <= WAIT_OPERATIONAL_TIME_OUT)
					{
						// Determine device state
						if (m_bTrustEvents)
						{
							// Trust the event on device state
							if (!m_ocaDeviceState.HasFlag(OcaDeviceState.Operational))
							{
								OcfHostInterface.LogInfo("EVENT: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
								reconnect = true;
							}
						}
						if (!reconnect)
						{
							// Check if there is a reconnect requested
							if (OcaSessionID.Invalid != m_ocaSessionID && OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
							{
								OcaDeviceState deviceState;
								OcaStatus result = m_ocaDeviceManagerProxy.GetState(out deviceState);
								if (OcaStatus.Ok == result)
								{
									// Trust the device state to be up to date
									m_ocaDeviceState = deviceState;
									m_bTrustEvents = true;

									if (!m_ocaDeviceState.HasFlag(OcaDeviceState.Operational))
									{
										OcfHostInterface.LogInfo("ACTIVE: OcaDevice state on {0}:{1} now {2}", HostOrIpAddress, Port, m_ocaDeviceState);
										reconnect = true;
									}
								}
								if (!reconnect)
								{
									Thread.Sleep(500);
								}
							}
							else
							{
								// Tears down the proxies, then the local event handler (taken out
								// of RootBlock object tracking), then the subscription proxy and
								// finally the session.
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
									// Remove object from object tracking as it is not registered with a network device yet.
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

								if (OcaSessionID.Invalid != m_ocaSessionID)
								{
									OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
									OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocaSessionID);
									m_ocaSessionID = OcaSessionID.Invalid;
								}

								OcfHostInterface.LogInfo("OcaConnection lost, trying to make a{0} connection to {1}:{2}", Secure ? " secure" : "n insecure", this.HostOrIpAddress, this.Port);
								DalrenexServiceBrowser serviceBrowser = null;
								string pskIdentity = DalrenexHostInterface.DefaultPskIdentity;
								if (m_firmwareUploadManager != null)
								{
									// Unlike the first connect in Connect, the manager's service
									// browser is passed in the connect parameters here.
									serviceBrowser = m_firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as DalrenexServiceBrowser;
									pskIdentity = m_firmwareUploadManager.PskIdentity;
								}
								else
								{
									OcfHostInterface.LogWarning("Firmware manager == NULL");
								}
								Ocp1ConnectParameters ocp1ConnectParameters = new Ocp1ConnectParameters(new OcaString(HostOrIpAddress),
																										 (OcaUint16)Port,
																										 SocketNetworkProtocolType.Tcp,
																										 serviceBrowser,
																										 new OcaString(HostOrIpAddress),
																										 Secure,
																										 new OcaString(pskIdentity));
								m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, ocp1ConnectParameters);

								//to wait for tcp connection
								Thread.Sleep(1000);

								if (OcaSessionID.Invalid != m_ocaSessionID)
								{
									OcfHostInterface.LogInfo("Connected to {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocaSessionID);
									//
									// Create proxies and set event handlers.
									m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);
									// A new object number from OcaBlock identifies the local
									// handler that the subscription's callback method targets.
									m_ocaDeviceManagerEventHandler = new OcaDeviceManagerEventHandler(OcaBlock.GetNewObjectNumber(), false, new OcaString("DeviceManagerEventHandler"));
									// Add object to object tracking as it is not served by a network device.
									OcaBlock.RootBlock.AddObject(m_ocaDeviceManagerEventHandler);
									m_ocaDeviceManagerEventHandler.StateChanged += OnOcaDeviceManagerStateChanged;
									m_ocaSubscriptionManagerProxy = new OcaSubscriptionManagerProxy(m_ocaSessionID);

									//
									// Subscribe to receive device state changes
									m_method = new OcaMethod(m_ocaDeviceManagerEventHandler.ObjectNumber, OcaEventHandler.OnEventMethodID);
									// Subscribes the handler's OnEvent method to the device
									// manager's property-changed event, with an empty blob and an
									// empty address. A failed subscription is only logged, so
									// state then comes from GetState polling alone.
									m_ocaEvent = new OcaEvent(m_ocaDeviceManagerProxy.TargetONo,
															  OcaRootEventHandler.PropertyChangedEventID);
									OcaStatus result = m_ocaSubscriptionManagerProxy.AddSubscription(m_ocaEvent,
																									 m_method,
																									 new OcaBlob(new OcaUint8[0]),
																									 OcaNotificationDeliveryMode.Normal,
																									 new Ocp1NetworkAddress(new OcaString(""), (OcaUint16)0));

									if (OcaStatus.Ok != result)
									{
										OcfHostInterface.LogError("Failed to add device manager property changed event subscription. Result {0}", result);
									}
									m_ocaFirmwareManagerProxy = new OcaFirmwareManagerProxy(m_ocaSessionID);
								}
								else
								{
									OcfHostInterface.LogError("No {0} connection could be made to {1}:{2}", Secure ? "secure" : "insecure", this.HostOrIpAddress, this.Port);
								}
							}
						}

						if (reconnect)
						{
							// Here the response handler is attached to the firmware manager proxy,
							// not to the controller as in the OCP branch; it is removed once the
							// response is handled.
							m_ocaFirmwareManagerProxy.ResponseReceived += OnOcaResponseReceived;
							m_startCommandTime = DateTime.Now;
							bool result = m_ocaFirmwareManagerProxy.BeginUnlock(out m_ocaCommandHandle, IntPtr.Zero);
							if (!result)
							{
								m_startCommandTime = DateTime.MinValue;
								OcfHostInterface.LogWarning("ACTIVE: Unable to unlock OcaFirmwareManager with session {0} on {1}:{2} device state now {3}",
															m_ocaSessionID, HostOrIpAddress, Port, m_ocaDeviceState);
								m_bTrustEvents = false;
							}
						}
					}
					else
					{
						m_bFailed = true;
						m_uploadState = UploadState.Finished;
						OcfHostInterface.LogError("Device not in operational state in time after upload {0} on {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
					}
				}
				else
				{
					DateTime currentTime = DateTime.Now;

					// Check response to unlock
					if (OcaCommandHandlerController.Instance.IsSessionIDValid(m_ocaSessionID))
					{
						if ((currentTime - m_startCommandTime).TotalMilliseconds <= 360000)
						{

							lock (m_receivedOcaResponses)
							{
								// The awaited handle has arrived; the other collected handles are
								// cleared with it.
								if (m_receivedOcaResponses.Contains(m_ocaCommandHandle))
								{
									m_receivedOcaResponses.Clear();

									OcaStatus unlockStatus = m_ocaFirmwareManagerProxy.EndUnlock(m_ocaCommandHandle);
									OcfHostInterface.LogInfo("End unlock response {0} for {1} on {2}:{3}", unlockStatus, (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
									// A Locked result is not an immediate failure: after a 90 s
									// pause the lock is taken and dropped again. Only a failed
									// Unlock after a successful Lock, or any other error code,
									// marks the upload failed.
									if (unlockStatus != OcaStatus.Ok)
									{
										// Did not get a lock
										if (OcaStatus.Locked == unlockStatus)
										{
											// Blocks the stepping thread for the full 90 s.
											Thread.Sleep(90000);
											// Check if device is again in operational state after upload
											unlockStatus = m_ocaFirmwareManagerProxy.Lock();
											OcfHostInterface.LogWarning("Re-aquire lock response {0} for {1} on {2}:{3}", unlockStatus, (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
											if (unlockStatus == OcaStatus.Ok)
											{
												unlockStatus = m_ocaFirmwareManagerProxy.Unlock();
												OcfHostInterface.LogWarning("Drop lock response {0} for {1} on {2}:{3}", unlockStatus, (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
												if (unlockStatus != OcaStatus.Ok)
												{
													m_bFailed = true;
												}
											}
										}
										else
										{
											m_bFailed = true;
										}
									} // if
									// Finished is reached whatever the outcome; m_bFailed decides
									// the reported status.
									m_ocaFirmwareManagerProxy.ResponseReceived -= OnOcaResponseReceived;
									m_startCommandTime = DateTime.MinValue;
									m_uploadState = UploadState.Finished;
								} // if
							} // lock
						}
						else
						{
							OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
							m_startCommandTime = DateTime.MinValue;
						}
					}
					else
					{
						OcfHostInterface.LogError("Timeout on waiting for unlock response {0} for {1}:{2}", (DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
						m_startCommandTime = DateTime.MinValue;
					}
				} // else 
				#endregion
			}
			else
			{
				OcfHostInterface.LogError("Unknown registration type {0} on {1}:{2}", m_registrationType, this.HostOrIpAddress, this.Port);
				m_bFailed = true;
				m_uploadState = UploadState.Finished;
			}

		}

		private void Finish()
		{
			// Releases resources in this order: controller handlers, the TFTP file and server use,
			// OCP and OCA proxies, the local OCA event handler and subscription, the sessions, and
			// lastly the status report.
			OcfHostInterface.LogInfo("Finish uploading {0} on {1}:{2}.",(DalrenexComponent)this.ComponentType, this.HostOrIpAddress, this.Port);
			OcpCommandHandlerController.Instance.ConnectionLost -= OnOcpConnectionLost;
			OcaCommandHandlerController.Instance.ConnectionLost -= OnOcaConnectionLost;
			OcpCommandHandlerController.Instance.ResponseReceived -= OnOcpResponseReceived;
			// Null when Start never reached the file registration.
			if (m_imageFileName != null)
			{
				TftpServerHelper.RemoveData(m_imageFileName);
				OcfHostInterface.LogInfo("Removed file '{0}' from TFTP server", m_imageFileName);
			}
			if (m_bTftpServerInUse)
			{
				TftpServerHelper.SessionFinished -= OnSessionFinished;
				TftpServerHelper.SessionProgress -= OnSessionProgress;
				TftpServerHelper.StopUsingServer();
			}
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
				// Remove object from object tracking as it is not registered with a network device yet.
				OcaBlock.RootBlock.RemoveObject(m_ocaDeviceManagerEventHandler.ObjectNumber);
				m_ocaDeviceManagerEventHandler.StateChanged -= OnOcaDeviceManagerStateChanged;
				m_ocaDeviceManagerEventHandler.Dispose();
				m_ocaDeviceManagerEventHandler = null;
			}
			if (m_ocaSubscriptionManagerProxy != null)
			{
				// The subscription is removed on the device only while the OCA session is still
				// valid; the proxy is disposed either way.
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
				OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocpSessionID);
				m_ocpSessionID = SessionID.INVALID;
			}

			if (OcaSessionID.Invalid != m_ocaSessionID)
			{
				OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
				OcfHostInterface.LogInfo("Disconnected from {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocaSessionID);
				m_ocaSessionID = OcaSessionID.Invalid;
			}

			// On success progress is set to 100, because the TFTP phase passed
			// DATA_TRANSPORT_PROGRESS_PART as its upper bound.
			if (m_bFailed)
			{
				NotifyUploadStatus(FirmwareUploadStatus.Failed);
			}
			else
			{
				NotifyUploadStatus(FirmwareUploadStatus.Succeeded);
				NotifyUploadProgress(100);
			}
		}

		private void NotifyUploadStatus(FirmwareUploadStatus status)
		{
			// Raised on the thread that runs the step; ComponentType throws once the object is
			// disposed.
			if (UploadStatus != null) {UploadStatus.Invoke(this, new UploadEventArgs(ComponentType, HostOrIpAddress, Port, status));}
		}

		private void NotifyUploadProgress(double progress)
		{
			// Also called from the TFTP server's event thread through OnSessionProgress.
			if (UploadProgress != null) {UploadProgress.Invoke(this, new ProgressEventArgs(ComponentType, HostOrIpAddress, Port, progress));}
		}


		private void OnSessionProgress(object sender, TftpProgressEventArgs e)
		{
			// The shared TFTP server reports every session; only this uploader's file is handled,
			// compared case-insensitively.
			if (e.FileName.Equals(m_imageFileName, StringComparison.OrdinalIgnoreCase))
			{
				if (!m_bTftpProgressDetect)
				{
					// This flag is what lets WaitForStateUpdating move on.
					m_bTftpProgressDetect = true;
				}
				NotifyUploadProgress(ProgressCalculator.CalculateProgress(0, DATA_TRANSPORT_PROGRESS_PART, e.Progress, 100));
				// At 100 percent a Success finished event is raised directly, so
				// WaitForAllDataSent need not wait for the server's own one. A later real event
				// only overwrites the state and sets the event again.
				if (100 == e.Progress)
				{
					OcfHostInterface.LogInfo("File transfer 100% {0}", m_imageFileName);
					OnSessionFinished(sender, new TftpFinishedEventArgs(e.Host, e.Port, e.FileName, TftpFinishedEventArgs.TftpFinishedState.Success));
				}
			}
		}

		private void OnSessionFinished(object sender, TftpFinishedEventArgs e)
		{
			if (e.FileName.Equals(m_imageFileName))
			{
				// The state is stored before the event is set, so the woken step reads this
				// result.
				m_dataTransferFinishedState = e.State;
				// A false return from Set is only logged; the waiting step then runs until its
				// time limit.
				if (!m_dataTransferFinished.Set())
				{
					OcfHostInterface.LogInfo("The data transfer finished event could not be signalled");
				}
			}
		}

		void OnFailsafeDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
		{
			// Compares the discovered host name with HostOrIpAddress as plain strings.
			if (e.Added && e.HostName == HostOrIpAddress)
			{
				m_bFailSafe = true;
			}
		}

		private void OnOcaConnectionLost(object sender, Oca.Ocf.ConnectionLostEventArgs e)
		{
			// Only this uploader's session is dropped; the ID becomes invalid, and Reconnect
			// reacts to that by reconnecting.
			if (m_ocaSessionID == e.SessionID)
			{
				OcfHostInterface.LogInfo("OCA connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);
				OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
				m_ocaSessionID = OcaSessionID.Invalid;
			}
		}

		private void OnOcpConnectionLost(object sender, Ixdalin.CAP.OCP.ConnectionLostEventArgs e)
		{
			// Same handling for OCP: the stored ID is set to INVALID, which Reconnect checks
			// before polling.
			if (m_ocpSessionID == e.SessionID)
			{
				OcfHostInterface.LogInfo("OCP connection lost for {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocpSessionID);
				OcpCommandHandlerController.Instance.Disconnect(m_ocpSessionID);
				m_ocpSessionID = SessionID.INVALID;
			}
		}

		public void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
		{
			// Called before the Idle step; the manager supplies the registration type, domain,
			// service browser, PSK identity and failsafe events.
			m_firmwareUploadManager = firmwareUploadManager;
		}

		#endregion
	}
}
