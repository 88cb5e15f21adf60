/*
 * Resets one device as a state machine: the caller calls ExecuteUploadStep again and again until
 * it returns false. The first step subscribes to OCA connection-lost and device-discovery events
 * and reads the device's registration type and domain name from the upload manager. Later steps
 * connect over OCA, pass control to SendReset, and then poll by reconnecting until the device
 * manager reports a good state or a timeout passes. Discovery events and port lookups can change
 * Port and the registration type between steps, and each new connect attempt uses the current
 * values. Results reach the caller through the UploadStatus and UploadProgress events.
 */
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.Ocf;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Framework;
using Oca.Occ.DataTypes.Management;
using Oca.Occ.Proxies.Managers;
using Oca.HostInterface.Interfaces;
using Oca.Ocp1;
using System;
using System.Net;
using System.Runtime.InteropServices;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload.DeviceReset
{
    public partial class GenericDeviceReset : IFirmwareImageUploader, IFirmwareUploadManagerUser
    {
        /// <summary>
        /// States run in the order Idle, Connecting, SendingReset, WaitingForResetFinished,
        /// Finished. Connecting and WaitingForResetFinished repeat across calls until they succeed.
        /// Any failure jumps straight to Finished with m_bFailed set.
        /// </summary>
        private enum UploadState
        {
            Idle,
            Connecting,
            SendingReset,
            WaitingForResetFinished,
            Finished
        }

		private static string OBJECT_NAME = "GenericDeviceReset";
		private static ushort RESET_PORT = 22973;
        /// <summary>
        /// Measured from m_startResetTime, which is set 10 seconds in the past, so in real time the
        /// wait lasts about 170 seconds. It is also the scale passed to the progress calculation.
        /// </summary>
        private static int RESET_TIME_OUT = 180000; // 180 seconds= 3 mins
        /// <summary>
        /// Measured from the first Connecting step, not from the Idle step, so the Idle step uses
        /// none of this budget.
        /// </summary>
        private static int INITIAL_CONNECT_TIME_OUT = 120000; // 120 seconds = 2 mins

        private bool m_useIpV6 = false;
        private string m_hostOrIpAddress = null;
        private int m_port = 0;
        private IPAddress m_localIPAddress = null;
        private bool m_secure = false;

        private UploadState m_uploadState = UploadState.Idle;

        /// <summary>
        /// Invalid means no session is open. Each path that disconnects sets it back to Invalid, so
        /// InnerDispose and OnOcaConnectionLost never close the same session twice.
        /// </summary>
        private OcaSessionID m_ocaSessionID = OcaSessionID.Invalid;
        /// <summary>
        /// Created for each successful reconnect while waiting and disposed within the same call.
        /// InnerDispose disposes one that is left over.
        /// </summary>
        private OcaDeviceManagerProxy m_ocaDeviceManagerProxy = null;

        /// <summary>
        /// DateTime.MinValue marks that the connect timer has not started yet.
        /// </summary>
        private DateTime m_startInitialConnectTime = DateTime.MinValue;
        /// <summary>
        /// Every failure path sets this flag, and Finish reads it to report either Failed or
        /// Completed.
        /// </summary>
        private bool m_bFailed = false;
        /// <summary>
        /// Stays null when no manager is set. A null value never equals the OCA type constants, so
        /// Connect then ends the run as an unknown registration type.
        /// </summary>
        private string m_registrationType = null;
        private string m_domainName = null;
        /// <summary>
        /// DateTime.MinValue marks that the wait has not started. The first WaitForResetFinished
        /// call sets it.
        /// </summary>
        private DateTime m_startResetTime = DateTime.MinValue;
        private IFirmwareUploadManager m_firmwareUploadManager = null;
		/// <summary>
		/// Guards every public member and makes InnerDispose run only once.
		/// </summary>
		private bool m_bDisposed = false;

		public GenericDeviceReset()
		{
		}

		/// <summary>
		/// When disposing is false, nothing happens, because all the cleanup goes through
		/// InnerDispose.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
			{
				InnerDispose();
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The proxy is disposed first, then both event handlers are removed, and only then is the
		/// session closed. Because of this order, no handler runs against a torn-down instance. The
		/// flag makes repeated calls do nothing.
		/// </summary>
		private void InnerDispose()
		{
			if (!m_bDisposed)
			{
				if (null != m_ocaDeviceManagerProxy)
				{
					m_ocaDeviceManagerProxy.Dispose();
					m_ocaDeviceManagerProxy = null;
				}

				((OcaCommandHandler)OcaCommandHandlerController.Instance).ConnectionLost -= OnOcaConnectionLost;
				if (null != m_firmwareUploadManager)
				{
					m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;
				}

				if (OcaSessionID.Invalid != m_ocaSessionID)
				{
					OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);
					m_ocaSessionID = OcaSessionID.Invalid;
				}

				m_bDisposed = true;
			}
		}

        public virtual event EventHandler<UploadEventArgs> UploadStatus;
        protected virtual void raise_UploadStatus(object sender, UploadEventArgs e)
        {
            // Copies the delegate to a local before the null check, so a handler removed on
            // another thread between the check and the call cannot cause a null invoke.
            EventHandler<UploadEventArgs> eventhandler = this.UploadStatus;
            if (eventhandler != null)
            {
                eventhandler.Invoke(sender, e);
            }
        }

        public virtual event EventHandler<ProgressEventArgs> UploadProgress;
        protected virtual void raise_UploadProgress(object sender, ProgressEventArgs e)
        {
            EventHandler<ProgressEventArgs> eventhandler = this.UploadProgress;
            if (eventhandler != null)
            {
                eventhandler.Invoke(sender, e);
            }
        }

        public virtual OcpComponent ComponentType
        {
			get
			{
				if (!m_bDisposed)
				{
					// Returns the same component type for every device this instance resets.
					return OcpComponent.AllDevicesViaHTTP;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
        }

        public virtual int MaximumConcurrentUploads
        {
			get
			{
				if (!m_bDisposed)
				{
					// Puts no limit of its own on how many resets can run at once.
					return int.MaxValue;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
        }

        public virtual bool UseIpV6
        {
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				if (!m_bDisposed)
				{
					return m_useIpV6;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
			[param: MarshalAs(UnmanagedType.U1)]
			set
			{
				if (!m_bDisposed)
				{
					m_useIpV6 = value;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
        }

        public virtual string HostOrIpAddress
        {
			get
			{
				if (!m_bDisposed)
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
				if (!m_bDisposed)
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
        /// Can change in the middle of a run, through OnDeviceDiscovered or the manager's port
        /// lookup after a failed connect.
        /// </summary>
        public virtual int Port
        {
			get
			{
				if (!m_bDisposed)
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
				if (!m_bDisposed)
				{
					m_port = value;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
        }

        public virtual IPAddress LocalIPAddress
        {
			get
			{
				if (!m_bDisposed)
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
				if (!m_bDisposed)
				{
					m_localIPAddress = value;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
        }

        public virtual bool Secure
        {
			[return: MarshalAs(UnmanagedType.U1)]
			get
			{
				if (!m_bDisposed)
				{
					return m_secure;
				}
				else
				{
					throw new ObjectDisposedException(OBJECT_NAME);
				}
			}
			[param: MarshalAs(UnmanagedType.U1)]
			set
			{
				if (!m_bDisposed)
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
        /// Keeps neither the data nor the crc. It only throws if the object has been disposed.
        /// </summary>
        public virtual void SetData(byte[] data, int crc)
        {
			if (m_bDisposed)
			{
				throw new ObjectDisposedException(OBJECT_NAME);
			}
        }

        /// <summary>
        /// Does the work of one state per call. Returns true while more calls are needed and false
        /// after the Finished step has raised the final status.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool ExecuteUploadStep()
        {
			if (!m_bDisposed)
			{
				bool result = true;
				switch (m_uploadState)
				{
					// Subscriptions are made once, on the first step. They are removed in the
					// Finished step, or on Dispose if a run is stopped before Finished.
					case UploadState.Idle:
						{
							// register Ocf connection lost
							((OcaCommandHandler)OcaCommandHandlerController.Instance).ConnectionLost += OnOcaConnectionLost;

							if (null != m_firmwareUploadManager)
							{
								// Both lookups use HostOrIpAddress, so the host must be set before
								// the first step.
								m_registrationType = m_firmwareUploadManager.GetDeviceRegistrationType(HostOrIpAddress);
								m_domainName = m_firmwareUploadManager.GetDeviceDomainName(HostOrIpAddress);
								m_firmwareUploadManager.DeviceDiscovered += OnDeviceDiscovered;
							}

							// The Idle step makes no network call; the first connect attempt
							// happens on the next call.
							m_uploadState = UploadState.Connecting;

							break;
						}
					case UploadState.Connecting:
						{
							// A failed attempt leaves the state at Connecting, so the next call
							// tries again.
							Connect();

							break;
						}
					case UploadState.SendingReset:
						{
							SendReset();

							break;
						}
					case UploadState.WaitingForResetFinished:
						{
							WaitForResetFinished();

							break;
						}
					case UploadState.Finished:
						{
							// deregister Ocf connection lost
							((OcaCommandHandler)OcaCommandHandlerController.Instance).ConnectionLost -= OnOcaConnectionLost;

							if (null != m_firmwareUploadManager)
							{
								m_firmwareUploadManager.DeviceDiscovered -= OnDeviceDiscovered;
							}

							Finish();
							result = false;

							break;
						}
				}

				return result;
			}
			else
			{
				throw new ObjectDisposedException(OBJECT_NAME);
			}
        }

        /// <summary>
        /// Has no disposal check. The manager must be set before the first step, or no discovery
        /// subscription or registration type is taken.
        /// </summary>
        public virtual void SetFirmwareUploadManager(IFirmwareUploadManager firmwareUploadManager)
        {
            m_firmwareUploadManager = firmwareUploadManager;
        }

        /// <summary>
        /// Makes one connect attempt per call. For example, if the first call comes at t0, a call
        /// at t0 plus 121 seconds exceeds 120000 ms and finishes the run as failed before it tries
        /// again.
        /// </summary>
        private void Connect()
        {
            if (DateTime.MinValue == m_startInitialConnectTime)
            {
                m_startInitialConnectTime = DateTime.Now;
            }

            TimeSpan diff = DateTime.Now - m_startInitialConnectTime;
            if (diff.TotalMilliseconds > INITIAL_CONNECT_TIME_OUT)
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;

                OcfHostInterface.LogError("Could not connect to reset {0}:{1}", HostOrIpAddress, this.Port);
                return;
            }

            // try to connect to device
            OcfHostInterface.LogInfo("Trying to make a{0} connection to {1}:{2}", (this.Secure ? " secure" : "n insecure"), HostOrIpAddress, this.Port);

            // Any registration type other than the two OCA types, including null, ends the run at
            // once without a connect attempt.
            if (!FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) &&
                !FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // unknown registration type
                m_bFailed = true;
                m_uploadState = UploadState.Finished;

                OcfHostInterface.LogError("Unknown registration type {0} during Connect on {1}:{2}", m_registrationType, HostOrIpAddress, this.Port);
                return;
            }

            // reset variables
            m_ocaSessionID = OcaSessionID.Invalid;

            // OCA over HTTP
            OmneoServiceBrowser serviceBrowser = null;
            // Without a manager, the default PSK identity and a null service browser are used.
            string pskIdentity = OmneoHostInterface.DefaultPskIdentity;
            IFirmwareUploadManager firmwareUploadManager = m_firmwareUploadManager;

            if (null != firmwareUploadManager)
            {
                // The as cast gives a null browser if the manager returns some other browser type.
                serviceBrowser = firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                pskIdentity = firmwareUploadManager.PskIdentity;
            }
            else
            {
                OcfHostInterface.LogWarning("Firmware manager == NULL");
            }

            OcaBoolean secure = (OcaBoolean)this.Secure;
            OcaUint16 port = (OcaUint16)this.Port;

            OcaConnectParameters parameters = new Ocp1ConnectParameters(new OcaString(this.HostOrIpAddress), port, SocketNetworkProtocolType.IPv6dual, serviceBrowser, new OcaString(this.HostOrIpAddress), secure, new OcaString(pskIdentity));

            // An Invalid session ID means this attempt failed.
            m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, parameters);

            if (OcaSessionID.Invalid != m_ocaSessionID)
            {
                OcfHostInterface.LogInfo("Connected to {0}:{1} secure {2} (session = {3})", this.HostOrIpAddress, this.Port, this.Secure, m_ocaSessionID);

                // The session stays open so that the SendingReset step can use it.
                m_uploadState = UploadState.SendingReset;
            }
            else
            {
                IFirmwareUploadManager fwupManager = m_firmwareUploadManager;
                if (null != fwupManager)
                {
                    // On failure, asks the manager for the device's current port so the next
                    // attempt uses it. The state stays at Connecting.
                    ushort devicePort = fwupManager.GetDevicePort(m_hostOrIpAddress);
                    if (devicePort != Port)
                    {
                        OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, devicePort);
                        this.Port = devicePort;
                    }
                }
            }
        }

        /// <summary>
        /// Makes one reconnect attempt per call. A good device state moves the run to Finished,
        /// ProcessingFailed keeps it waiting, and any other answer fails the run.
        /// </summary>
        private void WaitForResetFinished()
        {
            if (DateTime.MinValue == m_startResetTime)
            {
                m_startResetTime = DateTime.Now;
                // Subtract 10 seconds from start time to give the device time to start the reset
                m_startResetTime = m_startResetTime.AddMilliseconds(-10000);
            }

            TimeSpan diff = DateTime.Now - m_startResetTime;
            double progress = diff.TotalMilliseconds;

            // For example, 171 seconds after the first call, diff is 181000 ms, which is more than
            // 180000, so the run fails.
            if (diff.TotalMilliseconds > RESET_TIME_OUT)
            {
                m_bFailed = true;
                m_uploadState = UploadState.Finished;

                OcfHostInterface.LogError("Could not reconnect after reset during WaitForResetFinished on {0}:{1}", HostOrIpAddress, this.Port);
                return;
            }

            // Progress is reported on every poll before the reconnect attempt, so the caller sees
            // it move even while connects fail.
            this.NotifyUploadProgress(ProgressCalculator.CalculateAsymptoticProgress(0, 100, progress, RESET_TIME_OUT));

            if (FirmwareUploadManagerHelpers.REG_TYPE_OCA.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase) ||
                FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC.Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
            {
                // try to connect to device
                OcfHostInterface.LogInfo("Trying to make a new {0} connection to {1}:{2}", this.Secure ? "secure" : "insecure", this.HostOrIpAddress, this.Port);

                OmneoServiceBrowser serviceBrowser = null;
                string pskIdentity = OmneoHostInterface.DefaultPskIdentity;
                IFirmwareUploadManager firmwareUploadManager = m_firmwareUploadManager;
                if (null != firmwareUploadManager)
                {
                    serviceBrowser = firmwareUploadManager.GetServiceBrowser(m_registrationType, m_domainName) as OmneoServiceBrowser;
                    pskIdentity = firmwareUploadManager.PskIdentity;
                }
                else
                {
                    OcfHostInterface.LogWarning("Firmware manager == NULL");
                }

                OcaBoolean secure = (OcaBoolean)this.Secure;
                OcaUint16 port = (OcaUint16)this.Port;

                OcaConnectParameters parameters = new Ocp1ConnectParameters(new OcaString(this.HostOrIpAddress), port, SocketNetworkProtocolType.IPv6dual, serviceBrowser, new OcaString(this.HostOrIpAddress), secure, new OcaString(pskIdentity));

                m_ocaSessionID = OcaCommandHandlerController.Instance.Connect(FirmwareUploadManagerHelpers.FWUT_OCA_NETWORK_ONO, parameters);

                if (OcaSessionID.Invalid != m_ocaSessionID)
                {
                    OcfHostInterface.LogInfo("Connected to {0}:{1} after reset (session = {2})", this.HostOrIpAddress, this.Port, m_ocaSessionID);

                    m_ocaDeviceManagerProxy = new OcaDeviceManagerProxy(m_ocaSessionID);

                    OcaDeviceState deviceState;
                    OcaStatus status = m_ocaDeviceManagerProxy.GetState(out deviceState);

                    // A device that reports a duplicate primary or secondary network address also
                    // counts as restarted, not only one marked Operational.
                    if (OcaStatus.OK == status
                        && (deviceState.HasFlag(OcaDeviceState.Operational) || deviceState.HasFlag(OcaDeviceState.HasDuplicateNwPriAddr) || deviceState.HasFlag(OcaDeviceState.HasDuplicateNwSecAddr)))
                    {
                        m_uploadState = UploadState.Finished;

                        OcfHostInterface.LogInfo("Device on {0}:{1} restarted correctly", HostOrIpAddress, Port);
                    }
                    else
                    {
                        // ProcessingFailed leaves the state unchanged, so the next step polls
                        // again. Any other result fails the run, for example an OK status whose
                        // state has none of the three flags.
                        if (OcaStatus.ProcessingFailed != status)
                        {
                            m_bFailed = true;
                            m_uploadState = UploadState.Finished;

                            OcfHostInterface.LogError("Device on {0}:{1} did not start correctly. State request return code {2} and state {3}", HostOrIpAddress, Port, status, deviceState);
                        }
                    }

                    // The proxy and session are closed after every successful connect, whatever
                    // the outcome, so each poll opens a fresh session.
                    if (null != m_ocaDeviceManagerProxy)
                    {
                        m_ocaDeviceManagerProxy.Dispose();
                    }
                    m_ocaDeviceManagerProxy = null;

                    OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);

                    OcfHostInterface.LogInfo("Disonnected from device on {0}:{1} (session = {2})", HostOrIpAddress, Port, m_ocaSessionID);

                    m_ocaSessionID = OcaSessionID.Invalid;
                }
                else
                {
                    IFirmwareUploadManager fwupManager = m_firmwareUploadManager;
                    if (null != fwupManager)
                    {
                        // As in Connect, picks up a changed port for the next attempt while the
                        // state stays unchanged.
                        ushort devicePort = fwupManager.GetDevicePort(m_hostOrIpAddress);
                        if (devicePort != Port)
                        {
                            OcfHostInterface.LogInfo("Device {0} detected a port change from port {1} to port {2}", HostOrIpAddress, Port, devicePort);
                            this.Port = devicePort;
                        }
                    }
                }
            }
            else
            {
                // A null or empty registration type, which a discovery event can set, takes
                // neither branch. Waiting then continues until the timeout or until a later
                // discovery sets an OCA type.
                if (!String.IsNullOrEmpty(m_registrationType))
                {
					// A device that comes back registered under this type counts as a failed
					// restart.
					if ("_dante-safe._udp.".Equals(m_registrationType, StringComparison.OrdinalIgnoreCase))
					{
						m_bFailed = true;
						m_uploadState = UploadState.Finished;

						OcfHostInterface.LogError("Device on {0}:{1} did not start correctly.", HostOrIpAddress, Port);
					}
					else
					{
						// unknown registration type
						m_bFailed = true;
						m_uploadState = UploadState.Finished;

						OcfHostInterface.LogError("Unknown registration type {0} during WaitForResetFinished on {1}:{2}", m_registrationType, HostOrIpAddress, Port);
					}
                }
            }
        }

        /// <summary>
        /// On success, sends the Completed status and then a final progress of 100. On failure, it
        /// sends only the Failed status.
        /// </summary>
        private void Finish()
        {
            if (this.m_bFailed)
            {
                this.NotifyUploadStatus(FirmwareUploadStatus.Failed);
            }
            else
            {
                this.NotifyUploadStatus(FirmwareUploadStatus.Completed);

                this.NotifyUploadProgress(100);
            }
        }

        #region Notification helpers

        private void NotifyUploadStatus(FirmwareUploadStatus status)
        {
            // Reads the current port, so the reports show any port change made during the run.
            // ComponentType throws if the object has been disposed.
            UploadEventArgs uploadEvent = new UploadEventArgs(this.ComponentType, this.HostOrIpAddress, this.Port, status);

            this.raise_UploadStatus(this, uploadEvent);
        }

        private void NotifyUploadProgress(double progress)
        {
            ProgressEventArgs progressEvent = new ProgressEventArgs(this.ComponentType, this.HostOrIpAddress, this.Port, progress);

            this.raise_UploadProgress(this, progressEvent);
        }

        #endregion

        #region Event handlers

        /// <summary>
        /// Matches a discovered device to this instance by host name or IP address, ignoring case,
        /// and ignores removal events. It updates the port and registration type that later connect
        /// attempts use.
        /// </summary>
        private void OnDeviceDiscovered(object sender, DiscoveredDeviceEventArgs e)
        {
			if (!m_bDisposed)
			{
				if (e.Added)
				{
					if (e.HostName.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase)
						|| e.HostIpAddress.Equals(HostOrIpAddress, StringComparison.OrdinalIgnoreCase))
					{
						uint port = e.Port;
						if (Port != (int)port)
						{
							OcfHostInterface.LogInfo("Port changed for {0} ({1}) from {2} to {3}", e.HostIpAddress, HostOrIpAddress, Port, port);
							this.Port = (int)port;
						}

						// Unlike the registration-type checks in Connect, this comparison is
						// case-sensitive, so a change in case alone still replaces the stored
						// value.
						if (m_registrationType != e.RegistrationType)
						{
							OcfHostInterface.LogInfo("Registration type changed from {0} to {1} for {2} ({3}) {4}:{5}", m_registrationType, e.RegistrationType, e.HostIpAddress, HostOrIpAddress, e.HostName, e.Port);
							m_registrationType = e.RegistrationType;
						}
					}
				}
			}
        }

        private void OnOcaConnectionLost(object sender, ConnectionLostEventArgs e)
        {
            OcaSessionID ocaSessionID = e.SessionID;

            // Acts only on this instance's own session. Sessions of other resets on the shared
            // handler are ignored.
            if (m_ocaSessionID == ocaSessionID)
            {
                // session has been lost
                OcfHostInterface.LogInfo("OCA connection lost for {0}:{1} (session = {2})", this.HostOrIpAddress, this.Port, m_ocaSessionID);

                OcaCommandHandlerController.Instance.Disconnect(m_ocaSessionID);

                // Clearing the ID keeps InnerDispose from disconnecting this session a second
                // time.
                m_ocaSessionID = OcaSessionID.Invalid;
            }
        }

        #endregion
    }
}
